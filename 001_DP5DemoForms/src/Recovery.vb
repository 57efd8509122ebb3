' Windows Forms screen that lists the system's disks, partitions and logical drives, scans a
' chosen FAT or NTFS volume for recoverable files, and copies the files the user ticks to a folder
' on another drive. Load arms a one-shot timer whose tick enumerates the drives and builds the
' drive tree. Selecting a tree node shows that item's details and records the selection that
' cmdStart_Click scans. The scan runs synchronously through a shared FatScanner or NtfsScanner
' whose events, received through _fileSystemScanner, update the counters and call
' Application.DoEvents so Stop stays clickable. Results appear as a checkable tree whose ticks set
' each file's Recover flag and a running count, and cmdRecover_Click then calls BeginRecovery,
' RecoverSelection and EndRecovery on the same scanner.
Imports System.Globalization
Imports System.IO
Imports DP5Engine

Public Class Recovery
    ''' <summary>
    ''' Interval in milliseconds for tmCallback, which delays the drive enumeration until after the
    ''' form has been shown.
    ''' </summary>
    Private Const DriveScanDelay As Long = 100
    Private Const DetailPanelPosX As Long = 5
    Private Const DetailPanelPosY As Long = 12
    ''' <summary>
    ''' Builds the key stored in _lastScanned and rebuilt in tvDrives_AfterSelect. Both sides must
    ''' format identically, e.g. disk 0 partition 2 gives "Disk #0, Partition #2", for reselecting a
    ''' scanned volume to show its results instead of its details.
    ''' </summary>
    Private Const LastScannedFormat As String = "Disk #{0}, Partition #{1}"
    ''' <summary>
    ''' Appended to LastScannedFormat for logical drives inside an extended partition, with its {2}
    ''' placeholder taking the logical drive number, so disk 1, partition 3, logical drive 0 gives
    ''' "Disk #1, Partition #3 - Logical Drive #0".
    ''' </summary>
    Private Const LogDriveExtraFormat As String = " - Logical Drive #{2}"
    ''' <summary>
    ''' tvDrives_AfterSelect and tvDrives_BeforeExpand compare node text with these two placeholder
    ''' texts to recognise untagged nodes, so editing a text here changes how those nodes are
    ''' detected.
    ''' </summary>
    Private Const NoDrives As String = "No drives found"
    Private Const NoMedia As String = "No media"
    Private Const NotToSameDrive As String = "Cannot recover to same drive as the one being scanned"
    Private Const FoundFilesHeading As String = "Files and directories detected"
    ''' <summary>
    ''' {0} receives the current _selectedFileCount, and lblFoundFiles is rewritten with it each
    ''' time a file's check state changes.
    ''' </summary>
    Private Const SelFileCountFormat As String = "Files and directories detected ({0} files selected for recovery)"
    Private Const ClearOldFilesPrompt As String = "Do you wish to delete any previously recovered files from {0} before you continue?"
    ''' <summary>
    ''' Shown as an OK/Cancel prompt when the chosen volume's drive letter is exactly "C"; Cancel
    ''' returns before any scanner is created.
    ''' </summary>
    Private Const CDriveWarning As String = "Warning: you are about to scan this system's C drive. Please see the manual for advice on this subject."

    ''' <summary>
    ''' Filled by AttachedDrive.ScanSystemDrives in tmCallback_Tick. Entries may be Nothing and are
    ''' skipped when the tree is built, and the array itself stays Nothing if enumeration throws.
    ''' </summary>
    Private _attachedDrives() As AttachedDrive
    ''' <summary>
    ''' tvDrives_AfterSelect sets these together when a FAT or NTFS volume is selected, and
    ''' cmdStart_Click reads them. _selectedLogicalDrive is set only for logical drives and is read
    ''' only when _selectedPartition is extended.
    ''' </summary>
    Private _selectedDrive As AttachedDrive
    Private _selectedPartition As DrivePartition
    Private _selectedLogicalDrive As LogicalDrive
    ''' <summary>
    ''' Root of the tree returned by the last RunScan. It is Nothing before any scan, after a failed
    ''' scan, or when the scanned volume was neither FAT nor NTFS, and the results view then shows
    ''' "Nothing found".
    ''' </summary>
    Private _rootDirectory As FileSystemDirectory

    ''' <summary>
    ''' Every scanner event handler below is attached through this WithEvents field. Assigning the
    ''' FAT or NTFS scanner to it in cmdStart_Click attaches those handlers, and setting it to
    ''' Nothing detaches them.
    ''' </summary>
    Private WithEvents _fileSystemScanner As FileSystemScanner
    ''' <summary>
    ''' At most one of these two is non-Nothing once a scan has started. cmdStop_Click and
    ''' cmdRecover_Click test them in FAT-then-NTFS order to pick the scanner to use.
    ''' </summary>
    Private _fatScanner As FatScanner
    Private _ntfsScanner As NtfsScanner

    ''' <summary>
    ''' Key built from LastScannedFormat for the most recently scanned volume; a matching selection
    ''' jumps straight to its results. _lastScannedPartition holds that volume itself and supplies
    ''' the results root label and the recovery source drive.
    ''' </summary>
    Private _lastScanned As String
    Private _lastScannedPartition As DrivePartition

    ''' <summary>
    ''' tmCallback_Tick caches these exact runtime types, and other code compares them with
    ''' GetType().Equals. A Tag is therefore matched to its own class only and never to a class
    ''' derived from it.
    ''' </summary>
    Private _attachedDriveType As Type
    Private _drivePartitionType As Type
    Private _logicalDriveType As Type
    Private _dirType As Type

    ''' <summary>
    ''' Every scan resets the two running totals that are shown during that scan. _selectedFileCount
    ''' counts files whose Recover flag is set and sizes the recovery progress bar.
    ''' </summary>
    Private _fileCount As Long
    Private _directoryCount As Long
    Private _selectedFileCount As Long

    ''' <summary>
    ''' Set by ShowMessage for any error message and by the failure paths of scan and recovery;
    ''' while set, an extra dialog points the user to the log file.
    ''' </summary>
    Private _scannerErrorsReported As Boolean
    ''' <summary>
    ''' True only while _DisplayDrives calls ExpandAll, which lets tvDrives_BeforeExpand cancel
    ''' expansion of drives that have no media.
    ''' </summary>
    Private _expandingAllDrives As Boolean
    ''' <summary>
    ''' cmdStop_Click sets this, and it is read after RunScan returns to choose between the
    ''' "stopped" and "complete" messages.
    ''' </summary>
    Private _scanStopped As Boolean

#Region "Event Consumers"

    ''' <summary>
    ''' Drops every reference the form holds and calls DestroyInstance on all three scanner classes
    ''' after clearing the local fields. Clearing _fileSystemScanner first also detaches its
    ''' WithEvents handlers.
    ''' </summary>
    Private Sub Recovery_FormClosing( _
        ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) _
        Handles Me.FormClosing
        _selectedDrive = Nothing
        _selectedPartition = Nothing
        _selectedLogicalDrive = Nothing
        _rootDirectory = Nothing

        _fileSystemScanner = Nothing
        FileSystemScanner.DestroyInstance()
        _fatScanner = Nothing
        FatScanner.DestroyInstance()
        _ntfsScanner = Nothing
        NtfsScanner.DestroyInstance()

        _lastScanned = String.Empty
        _lastScannedPartition = Nothing

        _attachedDriveType = Nothing
        _drivePartitionType = Nothing
        _logicalDriveType = Nothing
        _dirType = Nothing

        _fileCount = 0
        _directoryCount = 0
        _selectedFileCount = 0

        _scannerErrorsReported = False
        _expandingAllDrives = False

        If _attachedDrives IsNot Nothing Then
            Dim loopVar As Integer
            Dim toVar As Integer

            toVar = UBound(_attachedDrives)

            For loopVar = 0 To toVar
                _attachedDrives(loopVar) = Nothing
            Next loopVar
        End If
        _attachedDrives = Nothing
    End Sub

    ''' <summary>
    ''' Sets the browsing layout with the details list hidden, then arms tmCallback to tick once
    ''' after DriveScanDelay milliseconds. The slow drive enumeration runs in that tick so the form
    ''' appears first, and Me.Show() displays it now instead of after Load returns.
    ''' </summary>
    Private Sub Recovery_Load( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.Load
        _BrowsingDrives(showDetails:=False)
        tmCallback.Interval = DriveScanDelay
        tmCallback.Enabled = True
        LoadingLabel.Visible = False
        Me.Show()
    End Sub

    ''' <summary>
    ''' Scans the volume recorded by tvDrives_AfterSelect. That volume is _selectedLogicalDrive for
    ''' a logical drive and _selectedPartition otherwise, and its _lastScanned key is stored so
    ''' reselecting it later shows results. RunScan runs synchronously while scanner events update
    ''' the display. Only the three low-level device exceptions are caught, and each is shown,
    ''' logged with its stack trace and flagged; a normal return reports either completion or a
    ''' stop.
    ''' </summary>
    Private Sub cmdStart_Click( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles cmdStart.Click
        Dim errMsg As String
        Dim chosenPartition As DrivePartition
        Dim stackTrace As String
        Dim doRestore As Boolean
        Dim msgboxRet As MsgBoxResult
        Dim lowErr As LowLevelDeviceOpenException
        Dim driveReadErr As LowLevelSectorReadException
        Dim lowCloseErr As LowLevelDeviceCloseException

        ' Both flags start cleared because cmdStop_Click and ShowMessage can set them while
        ' RunScan is running.
        _scanStopped = False
        _scannerErrorsReported = False

        _fileCount = 0
        _directoryCount = 0

        ' The counters show zero at once because the FoundDir and FoundFile events update them
        ' only when items arrive.
        lblDirCount.Text = String.Format(CultureInfo.InvariantCulture, "{0}", _directoryCount)
        lblFileCount.Text = String.Format(CultureInfo.InvariantCulture, "{0}", _fileCount)

        ' An extended partition can be selected only through one of its logical drives, because
        ' _DisplayDrives never gives an extended partition a node of its own, so
        ' _selectedLogicalDrive is set on this path.
        If _selectedPartition.ExtendedPartition Then
            _lastScanned = String.Format( _
                CultureInfo.InvariantCulture, _
                LastScannedFormat & LogDriveExtraFormat, _
                _selectedDrive.Index, _
                _selectedPartition.PartitionNo, _
                _selectedLogicalDrive.LogicalDriveNo)
            chosenPartition = _selectedLogicalDrive
        Else
            _lastScanned = String.Format( _
                CultureInfo.InvariantCulture, _
                LastScannedFormat, _
                _selectedDrive.Index, _
                _selectedPartition.PartitionNo)
            chosenPartition = _selectedPartition
        End If
        _lastScannedPartition = chosenPartition
        ' The results of the partition scanned before go, so a scan that fails shows none of them.
        _rootDirectory = Nothing

        ' The comparison with "C" is exact and case-sensitive. Cancelling restores the buttons and
        ' returns before any scanner is created.
        If chosenPartition.DriveLetter.Equals("C") Then
            msgboxRet = MsgBox(CDriveWarning, _
                MsgBoxStyle.OkCancel, _
                My.Application.Info.Title)
            If msgboxRet = MsgBoxResult.Cancel Then
                lblProgress.Visible = False
                prgScanning.Visible = False
                cmdStop.Enabled = False
                cmdStart.Enabled = True
                cmdBack.Enabled = True
                Exit Sub
            End If
        End If

        ' Switches to the scanning layout: results are hidden, counters and the message list are
        ' shown, Stop is enabled, and Start, Back and the drive tree are disabled.
        _ScanningPartition(scanRunning:=True)

        errMsg = String.Empty
        stackTrace = String.Empty
        doRestore = False

        Try
            ' Both branches follow the same order: drop the other scanner, take the shared
            ' instance, attach it to _fileSystemScanner so its events reach this form, pass the
            ' file type list, then run the scan. RunScan returns the root directory of what it
            ' found.
            If chosenPartition.FormattedAsFat Then
                _ntfsScanner = Nothing
                _fatScanner = FatScanner.Scanner
                _fileSystemScanner = _fatScanner

                _fatScanner.SetFileTypes(GlobalItems.FileTypes())
                _rootDirectory = _fatScanner.RunScan( _
                    chosenPartition.DriveLetter, _
                    _selectedDrive.BytesPerSector, _
                    chosenPartition.FormattedAsFat32)
            ElseIf chosenPartition.FormattedAsNtfs Then
                _fatScanner = Nothing
                _ntfsScanner = NtfsScanner.Scanner
                _fileSystemScanner = _ntfsScanner

                _ntfsScanner.SetFileTypes(GlobalItems.FileTypes())
                _rootDirectory = _ntfsScanner.RunScan( _
                    chosenPartition.DriveLetter, _
                    _selectedDrive.BytesPerSector, _
                    chosenPartition.FormattedAsFat32)
            End If
        Catch lowErr
            doRestore = True
            errMsg = "Error while scanning: " & lowErr.Message
            stackTrace = lowErr.StackTrace
        Catch driveReadErr
            doRestore = True
            errMsg = "Error while scanning: " & driveReadErr.Message
            stackTrace = driveReadErr.StackTrace
        Catch lowCloseErr
            doRestore = True
            errMsg = "Error while scanning: " & lowCloseErr.Message
            stackTrace = lowCloseErr.StackTrace
        Finally
            ' Finally runs for both the caught errors and normal completion, and doRestore tells
            ' them apart. The stop text depends on _scanStopped, which is set if Stop was clicked
            ' while RunScan was processing events.
            If doRestore Then
                MsgBox(errMsg, MsgBoxStyle.Critical, My.Application.Info.Title)
                NativeMethods.WriteLogEntry(errMsg)
                NativeMethods.WriteLogEntry(stackTrace)
                _scannerErrorsReported = True
            Else
                If _scanStopped Then
                    errMsg = "Scan stopped by user. "
                Else
                    errMsg = "Scan complete. "
                End If
                errMsg &= "Click the 'Show Items Found' button to see the files " & _
                          "and folders that could be recovered."
                MsgBox(errMsg, _
                       MsgBoxStyle.Information, _
                       My.Application.Info.Title & " - Scan complete")
            End If
            ' ErrorMessage events can also set _scannerErrorsReported during a scan that otherwise
            ' succeeds, so this warning can follow a "Scan complete" message.
            If _scannerErrorsReported Then
                errMsg = "Errors were reported during scanning. " & _
                        "These are logged in the file " & _
                        GlobalItems.LogFileName()
                MsgBox(errMsg, _
                       MsgBoxStyle.Exclamation, _
                       My.Application.Info.Title & " - Errors reported")
            End If
        End Try

        ' Restores the browsing controls and shows Show Items Found. Start stays disabled until a
        ' new tree selection or the results view enables it.
        _ScanningPartition(scanRunning:=False)
    End Sub

    ''' <summary>
    ''' Runs while RunScan or RecoverSelection is still executing, reached through the
    ''' Application.DoEvents calls in the scanner event handlers. The FAT scanner is checked first,
    ''' matching which field cmdStart_Click left set.
    ''' </summary>
    Private Sub cmdStop_Click( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles cmdStop.Click
        If _fatScanner IsNot Nothing Then
            _fatScanner.StopScan()
        ElseIf _ntfsScanner IsNot Nothing Then
            _ntfsScanner.StopScan()
        End If
        _scanStopped = True
    End Sub

    Private Sub cmdBack_Click( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles cmdBack.Click
        Me.Close()
    End Sub

    Private Sub lblCopyright_Click( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles lblCopyright.Click
        NativeMethods.OpenBrowser(GlobalItems.Website())
    End Sub

    ''' <summary>
    ''' Performs the one-shot drive enumeration started by Recovery_Load. The timer is disabled
    ''' first so the tick never repeats, all selection state is reset, and the type objects used for
    ''' Tag matching are cached. A "scanning" label hides the drive tree while ScanSystemDrives
    ''' runs, and on success the tree is shown again and filled by _DisplayDrives.
    ''' </summary>
    Private Sub tmCallback_Tick( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles tmCallback.Tick
        Dim errMsg As String
        Dim stackTrace As String

        tmCallback.Enabled = False

        _lastScanned = Nothing
        _lastScannedPartition = Nothing

        _selectedDrive = Nothing
        _selectedPartition = Nothing
        _rootDirectory = Nothing

        _attachedDriveType = GetType(AttachedDrive)
        _drivePartitionType = GetType(DrivePartition)
        _logicalDriveType = GetType(LogicalDrive)
        _dirType = GetType(FileSystemDirectory)

        errMsg = String.Empty
        stackTrace = String.Empty

        Try
            Dim attachedDriveEx As AttachedDriveComException
            Dim attachedDriveWBEx As AttachedDriveWBException
            Dim attachedDriveC2Ex As AttachedDriveC2Exception
            Dim attachedDriveC2ProxyEx As AttachedDriveC2ProxyException
            Dim attachedDriveLDEx As AttachedDriveLDQueryException
            Dim attachedDriveHDEx As AttachedDriveHDQueryException
            Dim lowDeviceOpen As LowLevelDeviceOpenException
            Dim lowDeviceRead As LowLevelSectorReadException
            Dim lowDeviceClose As LowLevelDeviceCloseException
            Dim ae As ArgumentException

            Try
                lblDrives.Visible = False
                tvDrives.Visible = False
                grpDetails.Visible = False
                lblScanning.Visible = True
                Me.Cursor = Cursors.WaitCursor
                ' DoEvents lets the label and wait cursor paint before ScanSystemDrives blocks the
                ' UI thread.
                Application.DoEvents()
                _attachedDrives = AttachedDrive.ScanSystemDrives()
                Me.Cursor = Cursors.Default
                Application.DoEvents()
                lblScanning.Visible = False
                lblDrives.Visible = True
                tvDrives.Visible = True
                grpDetails.Visible = True
                _DisplayDrives()
            Catch attachedDriveEx
                errMsg = String.Format(CultureInfo.InvariantCulture, _
                    "Error while scanning system drives: {0}", _
                    attachedDriveEx.Message)
                stackTrace = attachedDriveEx.StackTrace
            Catch attachedDriveWBEx
                errMsg = String.Format(CultureInfo.InvariantCulture, _
                    "Error while scanning system drives: {0}", _
                    attachedDriveWBEx.Message)
                stackTrace = attachedDriveWBEx.StackTrace
            Catch attachedDriveC2Ex
                errMsg = String.Format(CultureInfo.InvariantCulture, _
                    "Error while scanning system drives: {0}", _
                    attachedDriveC2Ex.Message)
                stackTrace = attachedDriveC2Ex.StackTrace
            Catch attachedDriveC2ProxyEx
                errMsg = String.Format(CultureInfo.InvariantCulture, _
                    "Error while scanning system drives: {0}", _
                    attachedDriveC2ProxyEx.Message)
                stackTrace = attachedDriveC2ProxyEx.StackTrace
            Catch attachedDriveLDEx
                errMsg = String.Format(CultureInfo.InvariantCulture, _
                    "Error while scanning system drives: {0}", _
                    attachedDriveLDEx.Message)
                stackTrace = attachedDriveLDEx.StackTrace
            Catch attachedDriveHDEx
                errMsg = String.Format(CultureInfo.InvariantCulture, _
                    "Error while scanning system drives: {0}", _
                    attachedDriveHDEx.Message)
                stackTrace = attachedDriveHDEx.StackTrace
            Catch lowDeviceOpen
                errMsg = String.Format(CultureInfo.InvariantCulture, _
                    "Error while scanning system drives: {0}", _
                    lowDeviceOpen.Message)
                stackTrace = lowDeviceOpen.StackTrace
            Catch lowDeviceRead
                errMsg = String.Format(CultureInfo.InvariantCulture, _
                    "Error while scanning system drives: {0}", _
                    lowDeviceRead.Message)
                stackTrace = lowDeviceRead.StackTrace
            Catch lowDeviceClose
                errMsg = String.Format(CultureInfo.InvariantCulture, _
                    "Error while scanning system drives: {0}", _
                    lowDeviceClose.Message)
                stackTrace = lowDeviceClose.StackTrace
            Catch ae
                errMsg = String.Format(CultureInfo.InvariantCulture, _
                    "Error while scanning system drives: {0}", _
                    ae.Message)
                stackTrace = ae.StackTrace
            End Try
        Finally
            ' On failure the drive tree stays hidden, because it was hidden before enumeration and
            ' is shown again only on success. The wait cursor is reset here because the success
            ' path that resets it never ran.
            If Not String.IsNullOrEmpty(errMsg) Then
                MsgBox(errMsg, MsgBoxStyle.Critical, My.Application.Info.Title & " - Error")
                NativeMethods.WriteLogEntry(errMsg)
                NativeMethods.WriteLogEntry(stackTrace)
                MsgBox("This error has been logged in the file " + _
                    GlobalItems.LogFileName(), _
                    MsgBoxStyle.Exclamation, _
                    My.Application.Info.Title & " - Error reported")
                lblScanning.Visible = False
                spcDriveContents.Visible = True
                Me.Cursor = Cursors.Default
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Decides what the details area shows for the clicked node and whether Start is enabled. The
    ''' root and placeholder nodes carry no Tag, so they are handled before any Tag.GetType() call.
    ''' A partition or logical drive matching _lastScanned shows the stored results, while any other
    ''' FAT or NTFS volume shows its details and becomes the selection cmdStart_Click scans. Every
    ''' other outcome disables Start and leaves the previous selection fields as they were.
    ''' </summary>
    Private Sub tvDrives_AfterSelect( _
        ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) _
        Handles tvDrives.AfterSelect
        Dim nd As TreeNode
        Dim logicalDrive As LogicalDrive
        Dim logicalDriveText As String
        Dim drivePartition As DrivePartition
        Dim drivePartitionText As String
        Dim attachedDrive As AttachedDrive
        Dim okToScan As Boolean
        Dim hdColumnHead As ColumnHeader

        okToScan = False
        If e Is Nothing Then
            Exit Sub
        End If
        nd = e.Node
        ' One empty-headed 300-pixel column replaces the Item/Details pair to hold the single
        ' message row.
        If nd.Text.Equals(NoDrives) Or nd.Text.Equals(NoMedia) Then
            DriveDetailsView.Clear()
            hdColumnHead = New ColumnHeader()
            hdColumnHead.Width = 300
            hdColumnHead.Text = ""
            DriveDetailsView.Columns.Add(hdColumnHead)
            DriveDetailsView.Items.Add("No details to show")
            DriveDetailsView.Visible = True
        ElseIf nd.Parent Is Nothing Then
            DriveDetailsView.Clear()
            hdColumnHead = New ColumnHeader()
            hdColumnHead.Width = 300
            hdColumnHead.Text = ""
            DriveDetailsView.Columns.Add(hdColumnHead)
            DriveDetailsView.Items.Add("No details to show")
            DriveDetailsView.Visible = True
        ElseIf nd.Tag.GetType().Equals(_attachedDriveType) Then
            attachedDrive = DirectCast(nd.Tag, AttachedDrive)
            _ShowDriveDetails(attachedDrive)
        ElseIf nd.Tag.GetType().Equals(_drivePartitionType) Then
            drivePartition = DirectCast(nd.Tag, DrivePartition)
            drivePartitionText = String.Format( _
                CultureInfo.InvariantCulture, _
                LastScannedFormat, _
                drivePartition.ParentDrive.Index, _
                drivePartition.PartitionNo)
            ' Uses the same key format as cmdStart_Click, so selecting disk 0 partition 1 after
            ' scanning it gives "Disk #0, Partition #1" on both sides and shows the results
            ' instead. Start stays disabled in that case.
            If drivePartitionText.Equals(_lastScanned) Then
                _ShowScanResults()
            Else
                _ShowPartitionDetails(drivePartition)
                ' Only FAT and NTFS volumes can be scanned, though other formats still show their
                ' details. A plain partition clears _selectedLogicalDrive so cmdStart_Click cannot
                ' reuse an earlier logical drive.
                If drivePartition.FormattedAsFat Or _
                   drivePartition.FormattedAsNtfs Then
                    okToScan = True
                    _selectedDrive = drivePartition.ParentDrive
                    _selectedPartition = drivePartition
                    _selectedLogicalDrive = Nothing
                End If
            End If
        ElseIf nd.Tag.GetType().Equals(_logicalDriveType) Then
            logicalDrive = DirectCast(nd.Tag, LogicalDrive)
            logicalDriveText = String.Format( _
                CultureInfo.InvariantCulture, _
                LastScannedFormat & LogDriveExtraFormat, _
                logicalDrive.ParentDrive.Index, _
                logicalDrive.ParentPartition.PartitionNo, _
                logicalDrive.LogicalDriveNo)
            If logicalDriveText.Equals(_lastScanned) Then
                _ShowScanResults()
            Else
                ' A logical drive is displayed through the partition details routine. The
                ' selection also records its parent drive and its extended parent partition, which
                ' cmdStart_Click needs to build the logical-drive key.
                _ShowPartitionDetails(logicalDrive)
                If logicalDrive.FormattedAsFat Or _
                   logicalDrive.FormattedAsNtfs Then
                    okToScan = True
                    _selectedDrive = logicalDrive.ParentDrive
                    _selectedPartition = logicalDrive.ParentPartition
                    _selectedLogicalDrive = logicalDrive
                End If
            End If
        End If
        If okToScan Then
            cmdStart.Enabled = True
        Else
            cmdStart.Enabled = False
        End If
    End Sub

    Private Sub cmdShowItems_Click( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles cmdShowItems.Click
        _ShowScanResults()
    End Sub

    ''' <summary>
    ''' Only user clicks are acted on. Checked assignments made by _CheckOrUncheckNode and
    ''' _SingleFileSelection arrive with TreeViewAction.Unknown and are ignored, so a programmatic
    ''' change never re-enters this handler.
    ''' </summary>
    Private Sub tvFoundFiles_AfterCheck( _
        ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) _
        Handles tvFoundFiles.AfterCheck
        If e Is Nothing Then
            Exit Sub
        End If
        If e.Action = TreeViewAction.Unknown Then
            Exit Sub
        End If
        _CheckOrUncheckNode(e.Node, e.Node.Checked)
    End Sub

    ''' <summary>
    ''' Copies every file whose Recover flag is set under _rootDirectory to a new timestamped
    ''' folder, using whichever scanner ran the last scan. If the folder dialog is cancelled, the
    ''' method returns before changing anything on the form. The destination is given to the scanner
    ''' before BeginRecovery is called. The source is the drive letter of _lastScannedPartition, not
    ''' the current tree selection.
    ''' </summary>
    Private Sub cmdRecover_Click( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles cmdRecover.Click
        Dim errMsg As String
        Dim stackTrace As String
        Dim doRestore As Boolean
        Dim recoverTo As String
        Dim mbr As MsgBoxResult
        Dim lowDeviceErr As LowLevelDeviceOpenException
        Dim driveReadErr As LowLevelSectorReadException
        Dim diskFullErr As LowLevelDiskSpaceException
        Dim lowCloseErr As LowLevelDeviceCloseException
        Dim fileOpenErr As LowLevelFileOpenException
        Dim fileWriteErr As LowLevelFileWriteException
        Dim ntfsRecoveryErr As NtfsRecoveryException

        Dim lastScannedPath As String = _lastScannedPartition.DrivePath()
        Dim sourceDriveLetter As String = _lastScannedPartition.DriveLetter()
        recoverTo = _ValidTargetRecoveryPath(lastScannedPath)
        If String.IsNullOrEmpty(recoverTo) Then
            Exit Sub
        End If
        If _fatScanner IsNot Nothing Then
            _fatScanner.SetDestinationFolder(recoverTo)
        ElseIf _ntfsScanner IsNot Nothing Then
            _ntfsScanner.SetDestinationFolder(recoverTo)
        End If

        Cursor.Current = Cursors.WaitCursor

        lblInstructions.Visible = False
        cmdRecover.Visible = False
        ' The bar runs from 0 to the selected file count. The FilesFound event can replace that
        ' maximum with the scanner's own count, and RecoveryProgress never sets a value above the
        ' maximum.
        prgRecovery.Minimum = 0
        prgRecovery.Maximum = CInt(_selectedFileCount)
        prgRecovery.Visible = True
        lblRecovery.Visible = True
        cmdBack.Enabled = False
        cmdStart.Enabled = False
        cmdStop.Enabled = True
        lstMessages.Items.Clear()
        lstMessages.Visible = True
        lblMessages.Visible = True
        ' Cleared so that the warning after recovery reflects only errors raised during this
        ' recovery.
        _scannerErrorsReported = False

        ' Lets the recovery layout paint before the blocking recovery calls start.
        Application.DoEvents()

        doRestore = False
        errMsg = String.Empty
        stackTrace = String.Empty
        Try
            If _fatScanner IsNot Nothing Then
                ' Recovery is a fixed three-call sequence on one scanner. RecoverSelection
                ' receives the whole result tree from _rootDirectory, with Nothing as its second
                ' argument.
                _fatScanner.BeginRecovery(sourceDriveLetter)
                _fatScanner.RecoverSelection(_rootDirectory, Nothing)
                _fatScanner.EndRecovery()
            ElseIf _ntfsScanner IsNot Nothing Then
                _ntfsScanner.BeginRecovery(sourceDriveLetter)
                _ntfsScanner.RecoverSelection(_rootDirectory, Nothing)
                _ntfsScanner.EndRecovery()
            End If
        Catch lowDeviceErr
            doRestore = True
            errMsg = "Error during recovery: " & lowDeviceErr.Message
            stackTrace = lowDeviceErr.StackTrace
        Catch driveReadErr
            doRestore = True
            errMsg = "Error during recovery: " & driveReadErr.Message
            stackTrace = driveReadErr.StackTrace
        Catch diskFullErr
            doRestore = True
            errMsg = "Error during recovery: " & diskFullErr.Message
            stackTrace = diskFullErr.StackTrace
        Catch lowCloseErr
            doRestore = True
            errMsg = "Error during recovery: " & lowCloseErr.Message
            stackTrace = lowCloseErr.StackTrace
        Catch fileOpenErr
            doRestore = True
            errMsg = "Error during recovery: " & fileOpenErr.Message
            stackTrace = fileOpenErr.StackTrace
        Catch fileWriteErr
            doRestore = True
            errMsg = "Error during recovery: " & fileWriteErr.Message
            stackTrace = fileWriteErr.StackTrace
        Catch ntfsRecoveryErr
            doRestore = True
            errMsg = "Error during recovery: " & ntfsRecoveryErr.Message
            stackTrace = ntfsRecoveryErr.StackTrace
        Finally
            ' After a successful run the user can open the timestamped target folder in Explorer.
            ' A failure is shown, logged with its stack trace and a blank separator line, and
            ' flagged.
            If doRestore Then
                MsgBox(errMsg, MsgBoxStyle.Critical, My.Application.Info.Title)
                NativeMethods.WriteLogEntry(errMsg)
                NativeMethods.WriteLogEntry(stackTrace)
                NativeMethods.WriteLogEntry(String.Empty)    ' make the log file easier to read
                _scannerErrorsReported = True
            Else
                errMsg = "Recovery complete. Would you like to view the recovered files?"
                mbr = MsgBox(errMsg, MsgBoxStyle.YesNo, My.Application.Info.Title & " - Recovery complete")
                If mbr = MsgBoxResult.Yes Then
                    Process.Start("explorer.exe", recoverTo)
                End If
            End If
            If _scannerErrorsReported Then
                errMsg = "Errors were reported during scanning. " & _
                        "These are logged in the file " & _
                        GlobalItems.LogFileName()
                MsgBox(errMsg, _
                    MsgBoxStyle.Exclamation, _
                    My.Application.Info.Title & " - Errors reported")
            End If
        End Try

        ' Restores the browsing controls. In the Lite edition the instructions stay hidden because
        ' recovery is not offered there.
        Cursor.Current = Cursors.Default

        prgRecovery.Visible = False
        lblRecovery.Visible = False
        If AppConfig.LiteEdition() Then
            lblInstructions.Visible = False
        Else
            lblInstructions.Visible = True
        End If
        cmdBack.Enabled = True
        cmdStart.Enabled = True
        cmdStop.Enabled = False
        cmdRecover.Visible = True
        lstMessages.Visible = False
        lblMessages.Visible = False
    End Sub

#End Region

#Region "Routines"

    ''' <summary>
    ''' Base layout for browsing the drive tree. It hides every scan, results and recovery control,
    ''' rebuilds the details list with Item and Details columns, and leaves only Back enabled.
    ''' showDetails decides whether the now-empty list is visible; the detail routines pass True and
    ''' then fill it.
    ''' </summary>
    Private Sub _BrowsingDrives(ByVal showDetails As Boolean)
        lblScanHeading.Visible = False
        lblNoOfDirs.Visible = False
        lblDirCount.Visible = False
        lblNoOfFiles.Visible = False
        lblFileCount.Visible = False
        lblCurrDir.Visible = False
        lblDirName.Visible = False
        lblCurrFile.Visible = False
        lblFileName.Visible = False
        lblMessages.Visible = False
        lstMessages.Visible = False
        cmdShowItems.Visible = False
        lblProgress.Visible = False
        prgScanning.Visible = False
        tvFoundFiles.Visible = False
        lblFoundFiles.Visible = False
        cmdRecover.Visible = False
        lblInstructions.Visible = False
        prgRecovery.Visible = False
        lblRecovery.Visible = False
        DriveDetailsView.Clear()

        Dim hdColumnItem As ColumnHeader
        hdColumnItem = New ColumnHeader()
        hdColumnItem.Width = 110
        hdColumnItem.Text = "Item"
        DriveDetailsView.Columns.Add(hdColumnItem)

        hdColumnItem = New ColumnHeader()
        hdColumnItem.Width = 250
        hdColumnItem.Text = "Details"
        DriveDetailsView.Columns.Add(hdColumnItem)

        DriveDetailsView.Visible = showDetails
        cmdStart.Enabled = False
        cmdStop.Enabled = False
        cmdBack.Enabled = True
    End Sub

    ''' <summary>
    ''' Switches between the layout used while RunScan runs and the layout after it. Start is
    ''' disabled in both states and comes back only through a new tree selection or _ShowingFiles.
    ''' The drive tree is disabled during the scan, so the selection fields read by cmdStart_Click
    ''' stay fixed while it runs.
    ''' </summary>
    Private Sub _ScanningPartition(ByVal scanRunning As Boolean)
        If scanRunning Then
            DriveDetailsView.Visible = False
            tvFoundFiles.Visible = False
            lblFoundFiles.Visible = False
            cmdRecover.Visible = False
            lblInstructions.Visible = False
            prgRecovery.Visible = False
            lblRecovery.Visible = False
            lblScanHeading.Visible = True
            lblNoOfDirs.Visible = True
            lblDirCount.Visible = True
            lblNoOfFiles.Visible = True
            lblFileCount.Visible = True
            lblCurrDir.Visible = True
            lblDirName.Visible = True
            lblCurrFile.Visible = True
            lblFileName.Visible = True
            lblMessages.Visible = True
            lstMessages.Visible = True
            lstMessages.Items.Clear()
            cmdShowItems.Visible = False
            lblProgress.Visible = True
            prgScanning.Visible = True
            cmdStop.Enabled = True
            cmdStart.Enabled = False
            cmdBack.Enabled = False
            tvDrives.Enabled = False
        Else
            lblProgress.Visible = False
            prgScanning.Visible = False
            cmdStop.Enabled = False
            cmdStart.Enabled = False
            cmdBack.Enabled = True
            cmdShowItems.Visible = True
            cmdShowItems.Enabled = True
            lblFileName.Text = Nothing
            lblDirName.Text = Nothing
            lblCurrFile.Visible = False
            lblFileName.Visible = False
            lblCurrDir.Visible = False
            lblDirName.Visible = False
            tvDrives.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Results layout: the scan progress controls are hidden and the found-files tree is shown.
    ''' Recover starts disabled and is enabled once _SingleFileSelection counts a file. In the Lite
    ''' edition neither the Recover button nor its instructions appear.
    ''' </summary>
    Private Sub _ShowingFiles()
        DriveDetailsView.Visible = False
        lblScanHeading.Visible = False
        lblNoOfDirs.Visible = False
        lblDirCount.Visible = False
        lblNoOfFiles.Visible = False
        lblFileCount.Visible = False
        lblCurrDir.Visible = False
        lblDirName.Visible = False
        lblCurrFile.Visible = False
        lblFileName.Visible = False
        lblMessages.Visible = False
        lstMessages.Visible = False
        cmdShowItems.Visible = False
        lblProgress.Visible = False
        prgScanning.Visible = False
        tvFoundFiles.Visible = True

        lblFoundFiles.Text = FoundFilesHeading
        lblFoundFiles.Visible = True
        cmdRecover.Enabled = False
        If AppConfig.LiteEdition Then
            cmdRecover.Visible = False
            lblInstructions.Visible = False
        Else
            cmdRecover.Visible = True
            lblInstructions.Visible = True
        End If

        prgRecovery.Visible = False
        lblRecovery.Visible = False
        cmdStop.Enabled = False
        cmdStart.Enabled = True
        cmdBack.Enabled = True
    End Sub

    ''' <summary>
    ''' Asks for a destination folder until the user picks one whose root differs from
    ''' recoverFromPath, or returns Nothing if the dialog is cancelled. The dialog opens at the last
    ''' accepted folder, which is kept in NativeMethods.TargetRecoveryDir. The returned path is a
    ''' subfolder of the chosen folder, named from the current local time in yyyy-MM-dd_HHmmss form,
    ''' so two runs share a folder only if they start within the same second.
    ''' </summary>
    Private Function _ValidTargetRecoveryPath(ByVal recoverFromPath As String) As String
        Dim targetPath As String
        Dim valid As Boolean
        Dim cancelled As Boolean
        Dim currentDateTime As String

        targetPath = NativeMethods.TargetRecoveryDir

        valid = False
        cancelled = False
        Do Until valid
            dlgDestDir.Description = "Select location for recovered files"
            dlgDestDir.SelectedPath = targetPath
            If (dlgDestDir.ShowDialog(Me) <> DialogResult.OK) Then
                cancelled = True
                Exit Do
            End If

            targetPath = dlgDestDir.SelectedPath
            ' Roots are compared as plain strings. With recoverFromPath "D:\", a folder such as
            ' "D:\Saved" has root "D:\", so it is refused and the dialog reopens at that folder.
            If Directory.GetDirectoryRoot(targetPath).Equals(recoverFromPath) Then
                MsgBox(NotToSameDrive, _
                       MsgBoxStyle.Information, _
                       My.Application.Info.Title)
                valid = False
            Else
                valid = True
                NativeMethods.TargetRecoveryDir = targetPath
            End If
        Loop

        If cancelled Then
            Return Nothing
        End If

        ' Only the path is built here; the method creates no folder itself.
        currentDateTime = String.Format("{0:yyyy-MM-dd_HHmmss}", DateTime.Now())
        targetPath = Path.Combine(targetPath, currentDateTime)
        Return targetPath
    End Function

#Region "Show drives and partitions"

    ''' <summary>
    ''' Rebuilds tvDrives in three levels: the computer, one node per non-Nothing attached drive,
    ''' and under each drive with media one node per primary partition or per logical drive of an
    ''' extended partition. Drive, partition and logical drive nodes carry their object in Tag for
    ''' tvDrives_AfterSelect, and placeholder nodes carry none. Image indices follow the order the
    ''' images are added: 0 computer, 1 drive, 2 volume, 3 error.
    ''' </summary>
    Private Sub _DisplayDrives()
        Dim drvImg As ImageList
        Dim nodeIndex As Integer
        Dim partitionIndex As Integer
        Dim logicalDriveIndex As Integer
        Dim drive As AttachedDrive
        Dim partition As DrivePartition
        Dim logic As LogicalDrive
        Dim nodeText As String
        Dim nd As TreeNode

        drvImg = New ImageList
        drvImg.Images.Add(My.Resources.Computer)
        drvImg.Images.Add(My.Resources.Drive)
        drvImg.Images.Add(My.Resources.PieChart3DHS)
        drvImg.Images.Add(My.Resources._error)
        drvImg.Images.Add(My.Resources.search)    ' Not currently used
        tvDrives.ImageList = drvImg

        ' this prevents the tree from drawing while it's being updated
        tvDrives.BeginUpdate()

        tvDrives.Nodes.Clear()

        ' show the top-level node - this will be the name of the computer
        nodeText = String.Format( _
            CultureInfo.InvariantCulture, _
            "My Computer ({0})", _
            My.Computer.Name())
        nd = New TreeNode(nodeText, 0, 0)
        tvDrives.Nodes.Add(nd)
        ' With no drive array at all, the whole tree is disabled and shows only the placeholder.
        If _attachedDrives Is Nothing Then
            ' show the second-level node - this will be one of the non-selectable
            ' nodes that detail the lack of drives on the system
            nd = New TreeNode(NoDrives, 3, 3)
            tvDrives.Nodes(0).Nodes.Add(nd)
            tvDrives.Enabled = False
        Else
            For nodeIndex = 0 To UBound(_attachedDrives)
                drive = _attachedDrives(nodeIndex)
                If drive Is Nothing Then
                    Continue For
                Else
                    ' second-level node - if we've got this far then we know we've got
                    ' some drives, so each one of these nodes is fair game for
                    ' expansion into separate partitions
                    nodeText = drive.ModelName()
                    ' The size is appended only when media is loaded. For example, a
                    ' 500107862016-byte disk gets " (465.76GB)" after its model name.
                    If drive.MediaLoaded() Then
                        nodeText &= String.Format( _
                            CultureInfo.InvariantCulture, _
                            " ({0})", _
                            _FormatSize(drive.DriveSize))
                    End If
                    nd = New TreeNode(nodeText, 1, 1)
                    nd.Tag = drive    ' attach the drive to the node
                    tvDrives.Nodes(0).Nodes.Add(nd)

                    If drive.MediaLoaded() Then
                        ' third-level nodes - here we add the partitions that exist
                        ' on each drive if (and only if) media is loaded in the drive
                        For partitionIndex = 0 To drive.PartitionCount() - 1
                            partition = drive.Partition(CUInt(partitionIndex))
                            If partition Is Nothing Then
                                Continue For
                            End If
                            ' An extended partition gets no node of its own. Its logical drives
                            ' are added directly under the drive node, each labelled with its path
                            ' and size.
                            If partition.ExtendedPartition() Then
                                For logicalDriveIndex = 0 To partition.LogicalDriveCount() - 1
                                    logic = partition.Drive(CUInt(logicalDriveIndex))
                                    If logic Is Nothing Then
                                        Continue For
                                    End If
                                    nodeText = String.Format( _
                                        CultureInfo.InvariantCulture, _
                                        "{0} ({1})", _
                                        logic.DrivePath(), _
                                        _FormatSize(logic.PartitionSize))
                                    nd = New TreeNode(nodeText, 2, 2)
                                    nd.Tag = logic
                                    ' LastNode is the drive node added above, because drives are
                                    ' appended in order and nothing else is added under the root
                                    ' in between.
                                    tvDrives.Nodes(0).LastNode.Nodes.Add(nd)
                                Next logicalDriveIndex
                            Else
                                ' partition nodes - drive letter plus formatted size
                                nodeText = String.Format( _
                                    CultureInfo.InvariantCulture, _
                                    "{0} ({1})", _
                                    partition.DrivePath(), _
                                    _FormatSize(partition.PartitionSize))
                                nd = New TreeNode(nodeText, 2, 2)
                                nd.Tag = partition
                                tvDrives.Nodes(0).LastNode.Nodes.Add(nd)
                            End If
                        Next partitionIndex
                    Else
                        ' nothing is loaded in the drive, so show 'no media'
                        nd = New TreeNode(NoMedia, 3, 3)
                        tvDrives.Nodes(0).LastNode.Nodes.Add(nd)
                    End If
                End If
            Next nodeIndex
        End If
#Const ActivateDriveExpansion = True
#If ActivateDriveExpansion Then
            ' This projects the tree control in an expanded state; for cases where
            ' multiple disks exist on or are attached to the system, it allows the internal
            ' structure to be displayed at once
            _expandingAllDrives = True
            tvDrives.ExpandAll()
#End If
        ' show the tree updates now that we've finished
        tvDrives.EndUpdate()
        _expandingAllDrives = False
    End Sub

    Private Sub tvDrives_BeforeExpand( _
        ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) _
        Handles tvDrives.BeforeExpand
        Dim nd As TreeNode

        ' This code:
        ' (a) Stops "No Media" boxes from being generated on initial load, and
        ' (b) Keeps "No Media" reports from being generated when the user expands
        '     the child boxes in order to see which partitions are present on the
        '     attached storage devices
        If _expandingAllDrives AndAlso e.Node.Nodes.Count() = 1 Then
            For Each nd In e.Node.Nodes
                If nd.Text.Equals(NoMedia) Then
                    e.Cancel = True
                End If
            Next nd
        End If
    End Sub

    ''' <summary>
    ''' Values below 1024 are printed as whole bytes. Larger values are divided by 1024 while above
    ''' 1000, stepping through KB, MB, GB and TB, and printed with two decimals. Because the loop
    ''' tests against 1000, 1048000 bytes first becomes 1023.44KB, is divided again and shows as
    ''' "1.00MB". TB is the last unit, so larger values keep growing in TB.
    ''' </summary>
    Private Shared Function _FormatSize(ByVal dataSize As ULong) As String
        Dim sizeVal As Double
        Dim sizeAbbr As String

        ' we want to avoid returning "1.00 bytes" for one byte as
        ' it looks untidy, so take a short-cut for small values
        If dataSize < 1024 Then
            Return String.Format(CultureInfo.InvariantCulture, "{0} bytes", dataSize)
        End If

        ' here is a small sample of values that will be returned for different data sizes:
        ' (1) 1234 bytes=1.21KB
        ' (2) 2235326 bytes=2.13MB
        ' (3) 6592932245 bytes=6.14GB
        sizeVal = dataSize
        sizeAbbr = Nothing
        Do While sizeVal > 1000 And Not sizeAbbr = "TB"
            sizeVal /= 1024
            ' VB string comparison treats Nothing as an empty string, so the first pass, with
            ' sizeAbbr still Nothing, picks KB.
            If sizeAbbr = Nothing Then
                sizeAbbr = "KB"
            ElseIf sizeAbbr = "KB" Then
                sizeAbbr = "MB"
            ElseIf sizeAbbr = "MB" Then
                sizeAbbr = "GB"
            ElseIf sizeAbbr = "GB" Then
                sizeAbbr = "TB"
            End If
        Loop
        Return String.Format(CultureInfo.InvariantCulture, "{0:f2}{1}", sizeVal, sizeAbbr)
    End Function

#End Region

#Region "Show files found during scan"

    ''' <summary>
    ''' Returns the image key for a file's icon, which is the file's extension. The first file with
    ''' a given extension adds that icon to imgList, and later files reuse it. A name
    ''' Path.GetExtension rejects uses ".dat", and names without an extension share the "" key. The
    ''' native icon handle is released with DestroyIcon once the icon has been added.
    ''' </summary>
    Private Shared Function _IconKeyForFile( _
        ByVal filename As String, _
        ByRef imgList As ImageList) As String
        Dim extension As String
        Dim icoHandle As ULong
        Dim retIco As Icon

        extension = ""
        retIco = Nothing
        Try
            extension = Path.GetExtension(filename)
        Catch ae As ArgumentException
            extension = ".dat"
        End Try
        If Not imgList.Images.ContainsKey(extension) Then
            icoHandle = AppConfig.IconForFileName(filename)
            Try
                ' IIf evaluates both value arguments, so Icon.FromHandle runs even for a zero
                ' handle. A zero handle, or any exception from FromHandle or from converting the
                ' handle, ends in the WinLogo icon.
                retIco = IIf(icoHandle = 0, Nothing, Icon.FromHandle(CType(CLng(icoHandle), IntPtr)))
            Catch ex As Exception
                retIco = SystemIcons.WinLogo
            End Try
            If retIco Is Nothing Then
                retIco = SystemIcons.WinLogo
            End If
            imgList.Images.Add(extension, retIco)
            NativeMethods.DestroyIcon(retIco.Handle)
        End If
        Return extension
    End Function

    ''' <summary>
    ''' Converts one directory listing into tree nodes, recursing into subdirectories so a single
    ''' call builds the whole tree. Directories are recognised by exact type and get the "dir" image
    ''' with their FileSystemDirectory as Tag. Every other item is treated as a FileSystemFile, and
    ''' its Recover flag is cleared so it matches its unticked check box. Returns Nothing instead of
    ''' an empty array when the list is Nothing or yields no nodes, and callers then build a
    ''' childless node.
    ''' </summary>
    Private Function _ChildNodes( _
        ByRef itemList As ArrayList, _
        ByRef imgList As ImageList) As TreeNode()
        Dim fsDir As FileSystemDirectory
        Dim fsFile As FileSystemFile
        Dim fileItem As FileSystemNode
        Dim fileSize As ULong
        Dim imgKey As String = "dir"
        Dim nodeText As String
        Dim ret() As TreeNode = Nothing
        Dim N As Integer = 0
        Dim nodeName As String = ""
        Dim fnNode As TreeNode
        Dim childNodes() As TreeNode

        If itemList Is Nothing Then
            Return ret
        End If
        For Each fileItem In itemList
            If fileItem Is Nothing Then
                Continue For
            End If
            Try
                nodeName = fileItem.Name()
                If fileItem.GetType().Equals(_dirType) Then
                    fsDir = DirectCast(fileItem, FileSystemDirectory)
                    imgKey = "dir"
                    childNodes = _ChildNodes(fsDir.DirectoryContents, imgList)
                    If childNodes Is Nothing Then
                        fnNode = New TreeNode(nodeName)
                    Else
                        fnNode = New TreeNode(nodeName, childNodes)
                    End If
                    fnNode.ImageKey = imgKey
                    fnNode.SelectedImageKey = imgKey
                    fnNode.Checked = False
                    fnNode.Tag = fsDir
                Else
                    fsFile = DirectCast(fileItem, FileSystemFile)
                    Try
                        imgKey = _IconKeyForFile(nodeName, imgList)
                    Catch ex As OverflowException
                        imgKey = Nothing
                    End Try
                    ' A reported size of zero falls back to RealSize, so Size 0 with RealSize 2048
                    ' shows "(2.00KB)".
                    fileSize = IIf(fsFile.Size() <> 0, fsFile.Size(), fsFile.RealSize())
                    nodeText = String.Format( _
                        CultureInfo.InvariantCulture, _
                        "{0}  ({1})", _
                        nodeName, _
                        _FormatSize(fileSize))
                    fnNode = New TreeNode(nodeText)
                    If Not String.IsNullOrEmpty(imgKey) Then
                        fnNode.ImageKey = imgKey
                        fnNode.SelectedImageKey = imgKey
                    End If
                    fnNode.Checked = False
                    fsFile.Recover = False
                    fnNode.Tag = fsFile
                End If
                ' The array grows by one element per accepted item. An item that throws one of the
                ' exceptions below is logged with its name and left out, while its siblings are
                ' still added.
                ReDim Preserve ret(N)
                ret(N) = fnNode
                N += 1
            Catch ane As ArgumentNullException
                NativeMethods.WriteLogEntry(ane.ParamName() & ane.Message() & " - " & nodeName)
            Catch fe As FormatException
                NativeMethods.WriteLogEntry(fe.Message() & " - " & nodeName)
            Catch ioore As IndexOutOfRangeException
                NativeMethods.WriteLogEntry(ioore.Message() & " - " & nodeName)
            End Try
        Next
        ' Runs once per directory level, keeping the form responsive while large result trees are
        ' built.
        Application.DoEvents()
        Return ret
    End Function

    ''' <summary>
    ''' Rebuilds tvFoundFiles from _rootDirectory under a node labelled with the scanned volume's
    ''' path, using a new image list each time. Without a scanned volume or a result tree, a single
    ''' "Nothing found" node is shown with check boxes off. _ChildNodes clears every file's Recover
    ''' flag, so _selectedFileCount is reset to match. Afterwards Start is disabled and Back
    ''' enabled, whether or not the build succeeded.
    ''' </summary>
    Private Sub _ShowScanResults()
        Dim imgFile As ImageList = New ImageList()
        Dim errMsg As String = String.Empty
        Dim topNode As TreeNode
        Dim childNodes() As TreeNode
        Dim imgKey, partitionPath As String

        Try
            _ShowingFiles()
            cmdBack.Enabled = False
            cmdStart.Enabled = False
            Cursor.Current = Cursors.WaitCursor
            LoadingLabel.Visible = True
            tvFoundFiles.Nodes.Clear()
            tvFoundFiles.ImageList = imgFile

            If _lastScannedPartition Is Nothing Or _rootDirectory Is Nothing Then
                imgKey = "none"
                imgFile.Images.Add(imgKey, My.Resources._error)
                topNode = New TreeNode("Nothing found")
                topNode.ImageKey = imgKey
                topNode.SelectedImageKey = imgKey
                tvFoundFiles.Nodes.Add(topNode)
                tvFoundFiles.CheckBoxes = False
            Else
                imgKey = "dir"
                imgFile.Images.Add(imgKey, My.Resources.Folder)
                partitionPath = _lastScannedPartition.DrivePath()
                childNodes = _ChildNodes(_rootDirectory.DirectoryContents, imgFile)
                If childNodes Is Nothing Then
                    topNode = New TreeNode(partitionPath)
                Else
                    topNode = New TreeNode(partitionPath, childNodes)
                End If
                topNode.ImageKey = imgKey
                topNode.SelectedImageKey = imgKey
                topNode.Tag = _rootDirectory
                topNode.Checked = False
                tvFoundFiles.Nodes.Add(topNode)
                ' Selection works through the check boxes, so the Lite edition, which has no
                ' Recover button, shows the tree without them.
                If AppConfig.LiteEdition Then
                    tvFoundFiles.CheckBoxes = False
                Else
                    tvFoundFiles.CheckBoxes = True
                End If
            End If

            _selectedFileCount = 0
            ' After CollapseAll, only the root level is left open.
            tvFoundFiles.CollapseAll()
            tvFoundFiles.Nodes(0).Expand()
        Catch nre As NullReferenceException
            errMsg = String.Format( _
                CultureInfo.InvariantCulture, _
                "Error while trying to display results of scan: {0}", _
                nre.Message)
        Catch ane As ArgumentNullException
            errMsg = String.Format( _
                CultureInfo.InvariantCulture, _
                "Error while trying to display results of scan: {0}", _
                ane.Message)
        Catch ae As ArgumentException
            errMsg = String.Format( _
                CultureInfo.InvariantCulture, _
                "Error while trying to display results of scan: {0}", _
                ae.Message)
        Catch fe As FormatException
            errMsg = String.Format( _
                CultureInfo.InvariantCulture, _
                "Error while trying to display results of scan: {0}", _
                fe.Message)
        Catch ioore As IndexOutOfRangeException
            errMsg = String.Format( _
                CultureInfo.InvariantCulture, _
                "Error while trying to display results of scan: {0}", _
                ioore.Message)
        Finally
            LoadingLabel.Visible = False
            If Not String.IsNullOrEmpty(errMsg) Then
                NativeMethods.WriteLogEntry(errMsg)
                MsgBox(errMsg, MsgBoxStyle.Exclamation, My.Application.Info.Title)
            End If
        End Try
        cmdBack.Enabled = True
        cmdStart.Enabled = False
        Cursor.Current = Cursors.Default
    End Sub

    '   The two routines below are compensating for an instance where the user
    '   clicks a folder to expand all of its nodes, but then clicks the
    '   checkbox of the main folder with the expectation that all boxes be
    '   checked - for large trees that is more difficult to predict due to
    '   way the tree object's 'after_check' event handler responds to
    '   such actions

    Private Sub _SingleFileSelection(ByRef trNode As TreeNode, ByVal selected As Boolean)
        Dim fsf As FileSystemFile

        ' Updates one file's selection. _selectedFileCount changes only when the file's Recover
        ' flag actually flips, so ticking a file that is already selected leaves a count of 3 at
        ' 3. The node's Tag must be a FileSystemFile. The node's own Checked is set too, keeping
        ' it in step when called for a directory tick, and the heading and Recover button follow
        ' the new count.
        If trNode Is Nothing Then
            Exit Sub
        End If
        fsf = CType(trNode.Tag, FileSystemFile)
        If selected Then
            If Not fsf.Recover() Then
                _selectedFileCount += 1
            End If
        Else
            If fsf.Recover() Then
                _selectedFileCount -= 1
            End If
        End If
        fsf.Recover = selected
        trNode.Checked = selected
        lblFoundFiles.Text = String.Format(CultureInfo.InvariantCulture, SelFileCountFormat, _selectedFileCount)
        If _selectedFileCount > 0 Then
            cmdRecover.Enabled = True
        Else
            cmdRecover.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' A directory node passes the state to every descendant, so ticking a folder selects every
    ''' file beneath it. Directory objects get no Recover flag; only file nodes reach
    ''' _SingleFileSelection and the count. Tag must not be Nothing, which holds for every checkable
    ''' node built by _ShowScanResults and _ChildNodes.
    ''' </summary>
    Private Sub _CheckOrUncheckNode( _
        ByRef tNode As TreeNode, _
        ByVal check As Boolean)
        Dim cd As TreeNode

        If tNode.Tag.GetType.Equals(_dirType) Then
            For Each cd In tNode.Nodes
                ' This assignment raises AfterCheck with TreeViewAction.Unknown, which the handler
                ' ignores, so the recursive call below does the work.
                cd.Checked = check
                _CheckOrUncheckNode(cd, check)
            Next cd
        Else
            _SingleFileSelection(tNode, check)
        End If
    End Sub

#End Region

#Region "Drive/Partition/Logical details"

    ''' <summary>
    ''' Lists the drive's properties as Item/Details rows after _BrowsingDrives has reset the list.
    ''' Multi-valued properties, the capabilities and power management entries, take one row each,
    ''' with the label only on the first row. Sizes go through _FormatSize, and the disk signature
    ''' is printed in hexadecimal.
    ''' </summary>
    Private Sub _ShowDriveDetails(ByVal drive As AttachedDrive)
        Dim capStg As String
        Dim index As Integer
        Dim powerIndex As Integer
        Dim col As ColumnHeader

        _BrowsingDrives(showDetails:=True)

        _AddItemToDriveDetailsView("Model name", drive.ModelName)
        _AddItemToDriveDetailsView("Volume name", drive.VolumeName)
        _AddItemToDriveDetailsView("Disk type", drive.DiskType)
        _AddItemToDriveDetailsView("Drive size", _FormatSize(drive.DriveSize))
        _AddItemToDriveDetailsView("Disk signature", String.Format(CultureInfo.InvariantCulture, "{0:X}", drive.DiskSignature))
        _AddItemToDriveDetailsView("Removable disk", drive.RemovableDisk())
        _AddItemToDriveDetailsView("Valid drive", drive.ValidDrive())
        _AddItemToDriveDetailsView("No. of partitions", drive.PartitionCount())
        _AddItemToDriveDetailsView("Availability", drive.Availability())
        _AddItemToDriveDetailsView("Bytes per sector", drive.BytesPerSector())

        For index = 0 To drive.CapabilityCount() - 1
            capStg = String.Format(CultureInfo.InvariantCulture, "{0} ({1})", drive.Capability(index), drive.CapabilityDescription(index))
            If index = 0 Then
                _AddItemToDriveDetailsView("Capabilities", capStg)
            Else
                _AddItemToDriveDetailsView("", capStg)
            End If
        Next index

        _AddItemToDriveDetailsView("Caption", drive.Caption())
        _AddItemToDriveDetailsView("Compression method", drive.CompressionMethod)
        _AddItemToDriveDetailsView("Config. Mgr. error code", drive.ConfigurationManagerErrorCode)
        _AddItemToDriveDetailsView("Configured by user?", drive.ConfigurationManagerUserConfiguration())
        _AddItemToDriveDetailsView("Creation class name", drive.CreationClassName())
        _AddItemToDriveDetailsView("Default block size", _FormatSize(drive.DefaultBlockSize))
        _AddItemToDriveDetailsView("Description", drive.Description())
        _AddItemToDriveDetailsView("Device ID", drive.DeviceId())
        _AddItemToDriveDetailsView("Error cleared", drive.ErrorCleared())
        _AddItemToDriveDetailsView("Error description", drive.ErrorDescription)
        _AddItemToDriveDetailsView("Error methodology", drive.ErrorMethodology)
        _AddItemToDriveDetailsView("Drive index", drive.Index())
        _AddItemToDriveDetailsView("Install date", drive.InstallDate.ToString())
        _AddItemToDriveDetailsView("Interface type", drive.InterfaceType())
        _AddItemToDriveDetailsView("Last error code", drive.LastErrorCode())
        _AddItemToDriveDetailsView("Manufacturer", drive.Manufacturer())
        _AddItemToDriveDetailsView("Max. block size", _FormatSize(drive.MaximumBlockSize))
        _AddItemToDriveDetailsView("Max. media size", _FormatSize(drive.MaximumMediaSize))
        _AddItemToDriveDetailsView("Media loaded", drive.MediaLoaded())
        _AddItemToDriveDetailsView("Media type", drive.MediaType())
        _AddItemToDriveDetailsView("Min. block size", _FormatSize(drive.MinimumBlockSize))
        _AddItemToDriveDetailsView("Drive name", drive.Name())
        _AddItemToDriveDetailsView("Needs cleaning?", drive.NeedsCleaning())
        _AddItemToDriveDetailsView("Number of media supported", drive.NumberOfMediaSupported())
        _AddItemToDriveDetailsView("Plug-and-Play device ID", drive.PlugAndPlayDeviceId())

        For powerIndex = 0 To drive.PowerManagementCount() - 1
            If powerIndex = 0 Then
                _AddItemToDriveDetailsView("Power management capability", drive.PowerManagementCapability(powerIndex))
            Else
                _AddItemToDriveDetailsView("", drive.PowerManagementCapability(powerIndex))
            End If
        Next powerIndex

        _AddItemToDriveDetailsView("Power management supported?", drive.PowerManagementSupported())
        _AddItemToDriveDetailsView("SCSI bus", drive.ScsiBus())
        _AddItemToDriveDetailsView("SCSI logical unit", drive.ScsiLogicalUnit())
        _AddItemToDriveDetailsView("SCSI port", drive.ScsiPort())
        _AddItemToDriveDetailsView("SCSI target ID", drive.ScsiTargetId())
        _AddItemToDriveDetailsView("Sectors per track", drive.SectorsPerTrack())
        _AddItemToDriveDetailsView("Status", drive.Status())
        _AddItemToDriveDetailsView("Status info", drive.StatusInformation)
        _AddItemToDriveDetailsView("System creation class name", drive.SystemCreationClassName())
        _AddItemToDriveDetailsView("System name", drive.SystemName())
        _AddItemToDriveDetailsView("Total cylinders", drive.TotalCylinders())
        _AddItemToDriveDetailsView("Total heads", drive.TotalHeads())
        _AddItemToDriveDetailsView("Total sectors", drive.TotalSectors())
        _AddItemToDriveDetailsView("Total tracks", drive.TotalTracks())
        _AddItemToDriveDetailsView("Tracks per cylinder", drive.TracksPerCylinder())

        ' A width of -1 sizes each ListView column to its longest item once all rows are present.
        For Each col In DriveDetailsView.Columns
            col.Width = -1
        Next col
    End Sub

    ''' <summary>
    ''' Visual Basic's implicit conversion turns non-string arguments such as Booleans and numbers
    ''' into String here; for example, True becomes "True".
    ''' </summary>
    Private Sub _AddItemToDriveDetailsView(ByVal label As String, ByVal value As String)
        Dim item As ListViewItem = New ListViewItem(label)

        item.SubItems.Add(value)
        DriveDetailsView.Items.Add(item)
    End Sub

    ''' <summary>
    ''' Follows the same pattern for a partition or logical drive: reset the list, add the rows,
    ''' then fit the columns. The format and style text come from the two helpers below.
    ''' </summary>
    Private Sub _ShowPartitionDetails(ByVal partition As DrivePartition)
        Dim clusterSize As ULong
        Dim col As ColumnHeader

        _BrowsingDrives(showDetails:=True)

        _AddItemToDriveDetailsView("Drive path", partition.DrivePath())
        _AddItemToDriveDetailsView("Partition size", _FormatSize(partition.PartitionSize))
        _AddItemToDriveDetailsView("Start sector", partition.StartSector())
        _AddItemToDriveDetailsView("End sector", partition.EndSector())
        ' The product of SectorsPerCluster and SectorSize is shown as bytes. For example, 8 and 512 give
        ' 4096, shown as "4.00KB".
        clusterSize = partition.SectorsPerCluster() * partition.SectorSize()
        _AddItemToDriveDetailsView("Cluster size (bytes)", _FormatSize(clusterSize))
        _AddItemToDriveDetailsView("Sector size (bytes)", partition.SectorSize())
        _AddItemToDriveDetailsView("Partition format", _PartitionFormat(partition))
        _AddItemToDriveDetailsView("Partition style", _PartitionStyle(partition))

        For Each col In DriveDetailsView.Columns
            col.Width = -1
        Next col
    End Sub

    ''' <summary>
    ''' FAT32 is tested only inside the FAT case. A Nothing partition, or one that is neither FAT
    ''' nor NTFS, reads "Unrecognised format".
    ''' </summary>
    Private Shared Function _PartitionFormat(ByVal partition As DrivePartition) As String
        Dim ret As String

        ret = "Unrecognised format"
        If partition Is Nothing Then
            Return ret
        End If
        If partition.FormattedAsFat Then
            If partition.FormattedAsFat32() Then
                ret = "FAT32"
            Else
                ret = "FAT"
            End If
        ElseIf partition.FormattedAsNtfs Then
            ret = "NTFS"
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Dynamic takes precedence over GPT when both are reported, and a partition that is neither is
    ''' labelled basic MBR.
    ''' </summary>
    Private Shared Function _PartitionStyle(ByVal partition As DrivePartition) As String
        Dim ret As String

        ret = "Basic, MBR"
        If partition Is Nothing Then
            ret = "Not applicable"
        ElseIf partition.DynamicDisk() Then
            ret = "Dynamic"
        ElseIf partition.GptDisk() Then
            ret = "Basic, GPT"
        End If
        Return ret
    End Function

#End Region

#Region "Scanner event handlers"

    ''' <summary>
    ''' Every handler in this region runs while RunScan or a recovery call is active. The ones
    ''' calling Application.DoEvents let the form repaint and process a Stop click meanwhile.
    ''' </summary>
    Private Sub _fileSystemScanner_TurboScanProgress( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles _fileSystemScanner.TurboScanProgress
        Application.DoEvents()
    End Sub

    Private Sub _fileSystemScanner_TurboScanStarting( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles _fileSystemScanner.TurboScanStarting
        lblProgress.Text = "Turbo Scan Progress"
        ' The turbo phase's progress event carries no figures, so the bar runs as a marquee until
        ' the deep scan switches it to a 0-100 block bar.
        prgScanning.Style = ProgressBarStyle.Marquee
        ShowMessage("Turbo scan starting...")
    End Sub

    Private Sub _fileSystemScanner_TurboScanEnding( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles _fileSystemScanner.TurboScanEnding
        ShowMessage("Turbo scan ended")
    End Sub

    Private Sub _fileSystemScanner_TurboFilesFound( _
        ByVal sender As Object, ByVal e As FilesFoundEventArgs) _
        Handles _fileSystemScanner.TurboFilesFound
        Dim stg As String

        stg = String.Format( _
            CultureInfo.InvariantCulture, _
            "Turbo scan found {0} files", _
            e.FileCount())
        ShowMessage(stg)
    End Sub

    Private Sub _fileSystemScanner_DeepScanStarting( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles _fileSystemScanner.DeepScanStarting
        lblProgress.Text = "Deep Scan Progress"
        prgScanning.Style = ProgressBarStyle.Blocks
        prgScanning.Minimum = 0
        prgScanning.Maximum = 100
        ShowMessage("Deep scan starting...")
    End Sub

    Private Sub _fileSystemScanner_DeepScanProgress( _
        ByVal sender As Object, ByVal e As DeepScanProgressEventArgs) _
        Handles _fileSystemScanner.DeepScanProgress
        Dim nextProgress As Integer

        ' VB's / operator is floating-point division, so sector 250 of 1000 gives 25.0 and CInt
        ' gives 25; CInt rounds halves to even.
        nextProgress = CInt((e.SectorNumber() / e.TotalSectors()) * 100)
        prgScanning.Value = nextProgress
        Application.DoEvents()
    End Sub

    Private Sub _fileSystemScanner_DeepScanEnding( _
        ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles _fileSystemScanner.DeepScanEnding
        lblProgress.Text = "Partition Scan Progress"
        ShowMessage("Deep scan ended")
    End Sub

    Private Sub _fileSystemScanner_DeepFilesFound( _
        ByVal sender As Object, ByVal e As FilesFoundEventArgs) _
        Handles _fileSystemScanner.DeepFilesFound
        Dim stg As String

        stg = String.Format( _
            CultureInfo.InvariantCulture, _
            "Deep scan found {0} files", _
            e.FileCount())
        ShowMessage(stg)
    End Sub

    Private Sub _fileSystemScanner_ErrorMessage( _
        ByVal sender As Object, ByVal e As MessageEventArgs) _
        Handles _fileSystemScanner.ErrorMessage
        Dim stg As String

        stg = "** Error: " & e.MessageText()
        ShowMessage(stg, errorMessage:=True)
    End Sub

    Private Sub _fileSystemScanner_InfoMessage( _
        ByVal sender As Object, ByVal e As MessageEventArgs) _
        Handles _fileSystemScanner.InfoMessage
        ShowMessage(e.MessageText())
    End Sub

    Private Sub _fileSystemScanner_RecoveryProgress( _
        ByVal sender As Object, ByVal e As ProgressEventArgs) _
        Handles _fileSystemScanner.RecoveryProgress
        ' A ProgressBar Value may not exceed its Maximum, which comes from _selectedFileCount or
        ' the FilesFound count. Larger file numbers therefore leave the bar where it is.
        If e.FileNumber() <= prgRecovery.Maximum() Then
            prgRecovery.Value = CInt(e.FileNumber())
        End If
        Application.DoEvents()
    End Sub

    Private Sub _fileSystemScanner_FoundDir( _
       ByVal sender As Object, ByVal e As FoundDirEventArgs) _
       Handles _fileSystemScanner.FoundDir
        ' The directory count rises only for items the scanner flags as new, while each FoundFile
        ' event counts one file.
        lblDirName.Text = e.DirName()
        If e.NewItem Then
            _directoryCount += 1
            lblDirCount.Text = String.Format(CultureInfo.InvariantCulture, "{0}", _directoryCount)
        End If
        Application.DoEvents()
    End Sub

    Private Sub _fileSystemScanner_FoundFile( _
        ByVal sender As Object, ByVal e As FoundFileEventArgs) _
        Handles _fileSystemScanner.FoundFile
        lblFileName.Text = e.FileName()
        _fileCount += 1
        lblFileCount.Text = String.Format(CultureInfo.InvariantCulture, "{0}", _fileCount)
        Application.DoEvents()
    End Sub

    Private Sub _fileSystemScanner_FilesFound( _
        ByVal sender As Object, ByVal e As FilesFoundEventArgs) _
        Handles _fileSystemScanner.FilesFound
        lblFileCount.Text = String.Format(CultureInfo.InvariantCulture, "{0}", e.FileCount())
        ' The scanner's count also becomes the recovery bar's maximum, replacing the selected-file
        ' count set in cmdRecover_Click.
        prgRecovery.Maximum = CInt(e.FileCount())
        Application.DoEvents()
    End Sub

#End Region

#End Region

#Region "Messages"

    ''' <summary>
    ''' Adds msg to the message list only while that list is visible, which is during a scan or a
    ''' recovery; otherwise the message is not displayed. Error messages are logged and set
    ''' _scannerErrorsReported whether shown or not, which later triggers the "Errors were reported"
    ''' dialog.
    ''' </summary>
    Private Sub ShowMessage( _
        ByVal msg As String, _
        Optional ByVal errorMessage As Boolean = False)
        ' Error messages are also written to the log file, which the admin
        ' can use to see exactly what's gone wrong if the data can't be recovered
        If lstMessages.Visible() Then
            lstMessages.Items.Add(msg)
            ' ensure that only the last item added is selected
            lstMessages.ClearSelected()
            ' Selecting the newest line scrolls the list to it.
            lstMessages.SetSelected(lstMessages.Items.Count() - 1, True)
            Application.DoEvents()
        End If
        If errorMessage Then
            NativeMethods.WriteLogEntry(msg)
            _scannerErrorsReported = True
        End If
    End Sub

#End Region
End Class
