Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' The Windows shell and window calls the forms make, and the program's log file.
''' </summary>
Friend NotInheritable Class NativeMethods

    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SC_CLOSE As Integer = &HF060
    Private Const MF_BYCOMMAND As Integer = &H0
    Private Const MF_GRAYED As Integer = &H1

    Private Shared _logFile As StreamWriter

    <DllImport("SHELL32", CharSet:=CharSet.Unicode)> _
    Private Shared Function ShellExecuteW(ByVal hwnd As IntPtr, ByVal verb As String, ByVal file As String, _
        ByVal parameters As String, ByVal directory As String, ByVal showCmd As Integer) As IntPtr
    End Function

    <DllImport("USER32")> _
    Private Shared Function GetSystemMenu(ByVal hwnd As IntPtr, ByVal revert As Boolean) As IntPtr
    End Function

    <DllImport("USER32")> _
    Private Shared Function EnableMenuItem(ByVal menu As IntPtr, ByVal item As Integer, ByVal flags As Integer) As Integer
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The folder the last recovery was written to; the next destination dialog opens there.
    ''' </summary>
    Friend Shared Property TargetRecoveryDir As String

    ''' <summary>
    ''' Hands the address (a web page or an e-mail address) to the shell, which opens the
    ''' browser or the mail program.
    ''' </summary>
    Friend Shared Sub OpenBrowser(ByVal url As String)
        ShellExecuteW(IntPtr.Zero, "open", url, Nothing, Nothing, SW_SHOWNORMAL)
    End Sub

    ''' <summary>
    ''' Greys out Close on the form's system menu, which disables the title bar's close button.
    ''' </summary>
    Friend Shared Sub DisableCloseWindowButton(ByVal form As Form)
        EnableMenuItem(GetSystemMenu(form.Handle, False), SC_CLOSE, MF_BYCOMMAND Or MF_GRAYED)
    End Sub

    <DllImport("USER32")> _
    Friend Shared Function DestroyIcon(ByVal icon As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Appends a line to the log file, opening it on first use.
    ''' </summary>
    Friend Shared Sub WriteLogEntry(ByVal text As String)
        If _logFile Is Nothing Then
            _logFile = New StreamWriter(GlobalItems.LogFileName(), True)
            _logFile.AutoFlush = True
        End If
        _logFile.WriteLine(text)
    End Sub

    Friend Shared Sub CloseLogFile()
        If _logFile IsNot Nothing Then
            _logFile.Close()
            _logFile = Nothing
        End If
    End Sub

End Class
