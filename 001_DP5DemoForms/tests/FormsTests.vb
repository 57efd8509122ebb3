Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports Microsoft.Win32

' The forms share one process-wide message queue state, the shell log and the registry: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The menu and About jobs, run through the forms' own controls and handlers on a thread of their own.
''' </summary>
Public Class FormsTests

    ''' <summary>
    ''' Runs body on an STA thread, as the program's UI thread, and rethrows what it threw.
    ''' </summary>
    Private Shared Sub RunOnUiThread(ByVal body As Action)
        Dim failure As Exception = Nothing
        Dim uiThread As New Threading.Thread(
            Sub()
                Try
                    body()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        uiThread.SetApartmentState(Threading.ApartmentState.STA)
        uiThread.Start()
        Assert.True(uiThread.Join(60000), "the forms did not finish")
        If failure IsNot Nothing Then
            ExceptionDispatchInfo.Capture(failure).Throw()
        End If
    End Sub

    ''' <summary>
    ''' Shows a form and lets it handle what showing sends it (Mono raises Load from there).
    ''' </summary>
    Private Shared Sub ShowForm(ByVal form As Form)
        form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Raises a control's Click event, as a mouse click on it does.
    ''' </summary>
    Private Shared Sub RaiseClick(ByVal target As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Points the shell stand-in at a new empty log file and returns its path.
    ''' </summary>
    Private Shared Function NewShellLog() As String
        Dim log As String = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("DP5_SHELL_LOG", log)
        Return log
    End Function

    <Fact>
    Public Sub MenuOffersDemoRecoveryAndEnablesNextOnChoice()
        RunOnUiThread(
            Sub()
                Using menu As New MainMenu
                    ShowForm(menu)
                    Assert.Equal("Recover My Data", menu.optRecover.Text)
                    menu.cmdNext.Enabled = False
                    menu.optHelp.PerformClick()
                    Assert.True(menu.cmdNext.Enabled)
                End Using
            End Sub)
    End Sub

    ''' <summary>
    ''' Exit, or the close box, asks; No keeps the menu; the second try is answered Yes and ends the
    ''' message loop with no further question.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ClosingAsksOnceNoKeepsTheMenuYesEndsIt(ByVal closeBox As Boolean)
        Dim questions As New List(Of String)
        Dim keptAfterNo As Boolean

        RunOnUiThread(
            Sub()
                Dim menu As New MainMenu
                Dim answers As New Queue(Of String)({"No", "Yes"})
                Dim answerer As New Timer With {.Interval = 50}
                ' answers each message box that opens: with the next answer, or Yes once they are used up
                AddHandler answerer.Tick,
                    Sub()
                        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot menu).ToList()
                            questions.Add(box.Text)
                            Dim answer As String = If(answers.Count > 0, answers.Dequeue(), "Yes")
                            box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = answer).PerformClick()
                        Next
                    End Sub
                AddHandler menu.Shown,
                    Sub()
                        answerer.Start()
                        For attempt As Integer = 1 To 2
                            If closeBox Then
                                menu.Close()
                            Else
                                menu.cmdExit.PerformClick()
                            End If
                            If attempt = 1 Then
                                keptAfterNo = menu.Visible AndAlso Not menu.IsDisposed
                            End If
                        Next
                    End Sub
                Application.Run(menu)
                answerer.Dispose()
            End Sub)

        Assert.True(keptAfterNo)
        Assert.Equal(2, questions.Count)
        Assert.All(questions, Sub(title) Assert.StartsWith("Close ", title))
    End Sub

    <Fact>
    Public Sub UpdateAndCopyrightLinksReachTheShell()
        Dim log As String = NewShellLog()

        RunOnUiThread(
            Sub()
                Using menu As New MainMenu
                    ShowForm(menu)
                    menu.optUpdates.PerformClick()
                    menu.cmdNext.PerformClick()
                    RaiseClick(menu.lblCopyright)
                End Using
            End Sub)

        Assert.Equal({"open www.teldario.com/updates", "open www.vendor.example"}, File.ReadAllLines(log))
        File.Delete(log)
    End Sub

    ''' <summary>
    ''' Help and Support hides the menu behind About; About's e-mail link reaches the shell as a
    ''' mailto: address; Close brings the menu back.
    ''' </summary>
    <Fact>
    Public Sub HelpShowsAboutWhoseEmailLinkReachesTheShellAndCloseReturns()
        Dim log As String = NewShellLog()
        Dim menuHidden As Boolean
        Dim menuBack As Boolean

        RunOnUiThread(
            Sub()
                Using menu As New MainMenu
                    ShowForm(menu)
                    Dim user As New Timer With {.Interval = 50}
                    AddHandler user.Tick,
                        Sub()
                            Dim aboutBox As About = Application.OpenForms.OfType(Of About)().FirstOrDefault()
                            If aboutBox IsNot Nothing AndAlso aboutBox.Visible Then
                                user.Stop()
                                menuHidden = Not menu.Visible
                                RaiseClick(aboutBox.lblEmailAddr)
                                aboutBox.cmdClose.PerformClick()
                            End If
                        End Sub
                    user.Start()
                    menu.optHelp.PerformClick()
                    menu.cmdNext.PerformClick()
                    menuBack = menu.Visible
                    user.Dispose()
                End Using
            End Sub)

        Assert.True(menuHidden)
        Assert.True(menuBack)
        Assert.Equal({"open mailto:support@vendor.example"}, File.ReadAllLines(log))
        File.Delete(log)
    End Sub

    ''' <summary>
    ''' About shows the registered user and serial number, or NOT REGISTERED for both when the key or
    ''' either value is missing.
    ''' </summary>
    <Theory>
    <InlineData(Nothing, Nothing, "NOT REGISTERED", "NOT REGISTERED")>
    <InlineData("Jo Bloggs", "DP5-1234-5678", "Jo Bloggs", "DP5-1234-5678")>
    <InlineData("Jo Bloggs", Nothing, "NOT REGISTERED", "NOT REGISTERED")>
    Public Sub AboutShowsTheRegistration(ByVal user As String, ByVal serial As String, ByVal shownUser As String, ByVal shownSerial As String)
        Registry.CurrentUser.DeleteSubKeyTree("Software\DP5", False)
        If user IsNot Nothing Then
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\DP5")
                key.SetValue("USER_NAME", user)
                If serial IsNot Nothing Then
                    key.SetValue("SERIAL_NUMBER", serial)
                End If
            End Using
        End If

        Try
            RunOnUiThread(
                Sub()
                    Using aboutBox As New About
                        ShowForm(aboutBox)
                        Assert.Equal(shownUser, aboutBox.lblUser.Text)
                        Assert.Equal(shownSerial, aboutBox.lblSerial.Text)
                    End Using
                End Sub)
        Finally
            Registry.CurrentUser.DeleteSubKeyTree("Software\DP5", False)
        End Try
    End Sub

    ''' <summary>
    ''' A new folder holding the test disk and an empty drive, which DP5_DISKS then names.
    ''' </summary>
    Private Shared Function MakeDisks() As String
        Dim disks As String = Path.Combine(Path.GetTempPath(), "dp5forms-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(disks)
        Dim script As New Diagnostics.ProcessStartInfo("bash", "make-test-disk.sh " & Path.Combine(disks, "disk1.img"))
        script.UseShellExecute = False
        script.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        Using making As Diagnostics.Process = Diagnostics.Process.Start(script)
            making.WaitForExit()
            Assert.Equal(0, making.ExitCode)
        End Using
        File.WriteAllBytes(Path.Combine(disks, "disk2.img"), New Byte() {})
        Environment.SetEnvironmentVariable("DP5_DISKS", disks)
        Return disks
    End Function

    ''' <summary>
    ''' Shows the wizard and waits for its first timer tick to list the drives.
    ''' </summary>
    Private Shared Sub ShowWizard(ByVal wizard As Recovery)
        ShowForm(wizard)
        Dim waited As Integer = 0
        Do While wizard.tvDrives.Nodes.Count = 0 AndAlso waited < 200
            Threading.Thread.Sleep(50)
            Application.DoEvents()
            waited += 1
        Loop
    End Sub

    ''' <summary>
    ''' The wizard's first timer tick lists the disk images as drives with their volumes, or No media;
    ''' selecting a drive or a volume shows its details, and a FAT or NTFS volume enables Start.
    ''' </summary>
    <Fact>
    Public Sub RecoveryWizardShowsTheDrivesAndTheirVolumes()
        Dim disks As String = MakeDisks()

        Try
            RunOnUiThread(
                Sub()
                    Using wizard As New Recovery
                        ShowWizard(wizard)
                        Dim computer As TreeNode = wizard.tvDrives.Nodes(0)
                        Assert.Equal("My Computer (" & Environment.MachineName & ")", computer.Text)
                        Assert.Equal({"disk1 (64.00MB)", "disk2"}, computer.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                        Assert.Equal({"C:\ (20.00MB)", "D:\ (8.00MB)", "E:\ (34.00MB)"}, computer.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                        Assert.Equal("No media", computer.Nodes(1).Nodes(0).Text)

                        wizard.tvDrives.SelectedNode = computer.Nodes(0)
                        Dim details = wizard.DriveDetailsView.Items.Cast(Of ListViewItem).ToDictionary(Function(i) i.Text, Function(i) i.SubItems(1).Text)
                        Assert.Equal("1234ABCD", details("Disk signature"))
                        Assert.Equal("3", details("No. of partitions"))
                        Assert.False(wizard.cmdStart.Enabled)

                        For Each volume As String In {"FAT", "NTFS", "FAT32"}
                            wizard.tvDrives.SelectedNode = computer.Nodes(0).Nodes({"FAT", "NTFS", "FAT32"}.ToList().IndexOf(volume))
                            details = wizard.DriveDetailsView.Items.Cast(Of ListViewItem).ToDictionary(Function(i) i.Text, Function(i) i.SubItems(1).Text)
                            Assert.Equal(volume, details("Partition format"))
                            Assert.Equal("Basic, MBR", details("Partition style"))
                            Assert.True(wizard.cmdStart.Enabled)
                        Next
                    End Using
                End Sub)
        Finally
            Directory.Delete(disks, True)
        End Try
    End Sub

    ''' <summary>
    ''' A scan of D: shows its results; a scan of E: once the disk is gone reports that it cannot open the volume
    ''' and then shows nothing found, not D:'s results under E:'s name.
    ''' </summary>
    <Fact>
    Public Sub ScanThatCannotOpenItsVolumeShowsNoEarlierResults()
        Dim disks As String = MakeDisks()
        Dim boxes As New List(Of String)
        Dim shown As New List(Of String)

        Try
            RunOnUiThread(
                Sub()
                    ' the menu loads the file types that the wizard hands to the scanner
                    Using menu As New MainMenu, wizard As New Recovery
                        ShowWizard(wizard)
                        Dim answerer As New Timer With {.Interval = 50}
                        ' answers each message box with OK
                        AddHandler answerer.Tick,
                            Sub()
                                For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot wizard).ToList()
                                    boxes.Add(box.Text)
                                    box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                                Next
                            End Sub
                        answerer.Start()
                        Dim volumes As TreeNodeCollection = wizard.tvDrives.Nodes(0).Nodes(0).Nodes
                        For Each volume As Integer In {1, 2}
                            wizard.tvDrives.SelectedNode = volumes(volume)
                            wizard.cmdStart.PerformClick()
                            wizard.cmdShowItems.PerformClick()
                            shown.Add(wizard.tvFoundFiles.Nodes(0).Text)
                            File.Delete(Path.Combine(disks, "disk1.img"))
                        Next
                        answerer.Dispose()
                    End Using
                End Sub)
        Finally
            Directory.Delete(disks, True)
            File.Delete(GlobalItems.LogFileName())
        End Try

        Assert.Equal({"D:\", "Nothing found"}, shown)
        Assert.EndsWith(" - Errors reported", boxes.Last())
    End Sub

End Class
