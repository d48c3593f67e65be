''' <summary>
''' Declares kernel32 imports for reading and writing profile-file values through the ANSI entry
''' points, and for blocking the calling thread; SyncService uses Sleep for its retry and per-user
''' pauses.
''' </summary>
Module Winapi32
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String,
ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer,
ByVal lpFileName As String) As Integer

    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String,
ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Public Declare Sub Sleep Lib "kernel32.dll" (ByVal Milliseconds As Integer)
End Module
