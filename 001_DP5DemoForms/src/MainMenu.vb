Imports System.IO
Imports DP5Engine

Public Class MainMenu

    ' these strings will be used by the semi-standardised code
    ' to make the message box dialogs work
    Private Const ExitConfirmPrompt As String = "Are you sure you wish to shut down {0}?"
    Private Const ExitConfirmTitle As String = "Close {0}?"

    ''' <summary>
    ''' True once the user has answered Yes to the shutdown prompt; both exit paths check it before
    ''' asking.
    ''' </summary>
    Private _closeConfirmed As Boolean

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' load supported file types, from beside this program (Application.ExecutablePath names the
        ' host process instead when the forms run inside another, as under a test host)
        Dim FileTypesPath As String = Path.Combine(My.Application.Info.DirectoryPath, "settings.ir4")
        ' File types are loaded in the constructor, before Load runs, so they are in place before
        ' any option can be chosen.
        GlobalItems.FileTypes = New SupportedFileTypeSet(True)
        GlobalItems.FileTypes.LoadFromFile(FileTypesPath)

        ' initialise 
        Me._closeConfirmed = False

    End Sub

    Private Sub MainMenu_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Re-run on every activation, including returning from a hidden-menu dialog, so Next
        ' matches the current selection.
        Me.cmdNext.Enabled = Me.optRecover.Checked Or Me.optUpdates.Checked Or Me.optHelp.Checked
    End Sub

    Private Sub MainMenu_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If AppConfig.LiteEdition Then
            Me.optRecover.Text = "Recover My Data"
        Else
            Me.optRecover.Text = "Recover My Data (and Advanced Tools)"
        End If

        ' don't show the form just yet
        Me.Hide()

    End Sub

    Private Sub lblCopyright_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblCopyright.Click
        NativeMethods.OpenBrowser(GlobalItems.Website())
    End Sub

    Private Sub cmdNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdNext.Click

        ' declare
        Dim AboutDialog As About
        Dim RecoverForm As Recovery

        ' initialise
        AboutDialog = New About
        RecoverForm = New Recovery

        If (Me.optRecover.Checked) Then
            ' The menu hides while the modal form runs and reappears only after it closes.
            Me.Hide()
            RecoverForm.ShowDialog()
            Me.Show()
        ElseIf (Me.optHelp.Checked) Then
            Me.Hide()
            AboutDialog.ShowDialog()
            Me.Show()
        ElseIf (Me.optUpdates.Checked) Then
            _CheckForUpdates()
        End If

        ' Both forms are created on every click, so both are disposed whichever option ran.
        AboutDialog.Dispose()
        AboutDialog = Nothing
        RecoverForm.Dispose()
        RecoverForm = Nothing
    End Sub

    Private Sub cmdExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        ' Only a Yes answer exits; No leaves the menu open with the flag still False.
        Me._closeConfirmed = (Me._CloseApp() = MsgBoxResult.Yes)
        If Me._closeConfirmed Then
            NativeMethods.CloseLogFile()
            Application.Exit()
        End If
    End Sub

    Private Sub MainMenu_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' shut down if we didn't already do a graceful shutdown
        If Not Me._closeConfirmed Then
            ' Skipped when the Exit button already got a Yes: Application.Exit raises FormClosing
            ' again, and without the flag the user would be asked twice.
            Me._closeConfirmed = (Me._CloseApp() = MsgBoxResult.Yes)
        End If

        ' if closing was successful, bye
        If Me._closeConfirmed Then
            NativeMethods.CloseLogFile()
            ' Application.Exit raises FormClosing again and, under Mono, has no guard against being
            ' entered again: it is called only when this closing did not come from it.
            If e.CloseReason <> CloseReason.ApplicationExitCall Then
                Application.Exit()
            End If
        Else

            ' otherwise, abort the action.
            e.Cancel = True

        End If

    End Sub

    Private Function _CloseApp() As MsgBoxResult

        ' initialise
        Dim InvariantCulture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        ' Prompt and title are both filled with the assembly title, formatted with invariant
        ' culture.
        Return MsgBox(String.Format(InvariantCulture, ExitConfirmPrompt, My.Application.Info.Title), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, String.Format(InvariantCulture, ExitConfirmTitle, My.Application.Info.Title))

    End Function


    Private Sub optRecover_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optRecover.CheckedChanged
        Me.cmdNext.Enabled = True
    End Sub

    Private Sub optSaveLoc_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.cmdNext.Enabled = True
    End Sub

    Private Sub optHelp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optHelp.CheckedChanged
        Me.cmdNext.Enabled = True
    End Sub

    Private Sub optUpdates_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optUpdates.CheckedChanged
        Me.cmdNext.Enabled = True
    End Sub

    Private Shared Sub _CheckForUpdates()

        NativeMethods.OpenBrowser("www.teldario.com/updates")

    End Sub

End Class
