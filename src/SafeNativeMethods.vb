' Declares ANSI kernel32 entry points for INI reads and writes and for disk free-space queries,
' all called from ModuleCommon. SuppressUnmanagedCodeSecurity skips the code-access security stack
' walk on each call, and the private constructor keeps the class from being instantiated.
Imports System.Security

<SuppressUnmanagedCodeSecurity()> _
Friend NotInheritable Class SafeNativeMethods
    Private Sub New()

    End Sub

    Friend Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Friend Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Friend Declare Ansi Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Integer

End Class
