Imports System.IO
Imports DP5Engine

''' <summary>
''' Items the forms share: the supported file types, the vendor's contact details and the log
''' file's path.
''' </summary>
Friend Module GlobalItems

    ''' <summary>
    ''' The file types loaded from settings.ir4 by MainMenu, handed to the scanners by Recovery.
    ''' </summary>
    Friend Property FileTypes As SupportedFileTypeSet

    Friend Function Company() As String
        Return "Sample Software Ltd"
    End Function

    Friend Function PhoneNo() As String
        Return "+44 (0) 1234 567 890"
    End Function

    Friend Function FaxNo() As String
        Return "+44 (0) 1234 567 891"
    End Function

    Friend Function Email() As String
        Return "mailto:support@vendor.example"
    End Function

    Friend Function Website() As String
        Return "www.vendor.example"
    End Function

    Friend Function SupportURL() As String
        Return "www.vendor.example/support"
    End Function

    ''' <summary>
    ''' The log file NativeMethods.WriteLogEntry appends to, in the temporary folder.
    ''' </summary>
    Friend Function LogFileName() As String
        Return Path.Combine(Path.GetTempPath(), "DP5Demo.log")
    End Function

End Module
