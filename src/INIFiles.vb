''' <summary>
''' Reads and writes single INI key values through the Unicode forms of the kernel32 profile-string
''' functions. INIRead and INIWrite share no state.
''' </summary>
Module INIFiles
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String) As String
        Dim RetVal As String
        Dim Length As Integer
        ' The API copies the value into this 1024-space buffer and returns how many characters it
        ' wrote, not counting the closing null, so longer values are cut short.
        RetVal = Space(1024)
        Length = GetPrivateProfileString(SectionName, KeyName, "", RetVal, RetVal.Length, INIPath)
        ' A missing key gives the empty default and a length of 0, so the result is an empty
        ' string rather than the padded buffer.
        If Length > 0 Then INIRead = RetVal.Substring(0, Length) Else INIRead = ""
    End Function
    Public Sub INIWrite(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal TheValue As String)
        WritePrivateProfileString(SectionName, KeyName, TheValue, INIPath)
    End Sub
End Module
