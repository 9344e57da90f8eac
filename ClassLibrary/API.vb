Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Windows profile (ini file) functions of Kernel32, in the forms clsIniFile calls them.
''' </summary>
Public Module API

    Public Declare Function GetPrivateProfileString Lib "Kernel32" _
        (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
        ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Declare Function GetProfileString Lib "Kernel32" _
        (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
        ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer) As Integer

    Public Declare Function GetPrivateProfileInt Lib "Kernel32" _
        (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, _
        ByVal lpFileName As String) As Integer

    Public Declare Function GetProfileInt Lib "Kernel32" _
        (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal nDefault As Integer) As Integer

    Public Declare Function WritePrivateProfileString Lib "Kernel32" _
        (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, _
        ByVal lpFileName As String) As Integer

    Public Declare Function WriteProfileString Lib "Kernel32" _
        (ByVal lpszSection As String, ByVal lpszKeyName As String, ByVal lpszString As String) As Integer

    ''' <summary>
    ''' WritePrivateProfileString with null section, key and value flushes the cached file. The file
    ''' name is passed as a plain string, so Nothing (the system profile) goes as a null pointer.
    ''' </summary>
    Public Declare Function FlushPrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileString" _
        (ByVal lpApplicationName As Long, ByVal lpKeyName As Long, ByVal lpString As Long, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' The String buffers are filled in place.
    ''' </summary>
    Public Declare Function GetPrivateProfileSection Lib "Kernel32" _
        (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Integer, _
        ByVal lpFileName As String) As Integer

    Public Declare Function GetPrivateProfileSectionNames Lib "Kernel32" _
        (ByVal lpszReturnBuffer As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

End Module
