''' <summary>
''' Wraps the kernel32 ANSI profile API so callers can read a key from an INI-style file as a
''' trimmed string, with missing keys or errors giving an empty string, and write a key back,
''' passing through the API's integer result.
''' </summary>
Module Useful
    'VB private profile settings
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Declare Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer


    Public Function GetVBPrivateProfileString(sHeading As String, sGroup As String, iMaxLen As Integer, sFile As String) As String
        Dim sTemp As String, iLength As Integer, sDefault As String

        On Error GoTo GetVBPrivateProfileString_Error
        ' The API writes at most nSize characters, counting its null terminator, so any longer
        ' stored value comes back cut short.
        sTemp = Space(iMaxLen)
        sDefault = ""
        ' A zero count means nothing was copied, such as a missing key, since the default is
        ' empty.
        If (GetPrivateProfileString(sHeading, sGroup, sDefault, sTemp, Len(sTemp), sFile) = 0) Then
            GetVBPrivateProfileString = ""
        Else
            ' The API ends the value with vbNullChar. Keep only what comes before it so the padding
            ' spaces are dropped.
            iLength = InStr(sTemp, vbNullChar, CompareMethod.Binary)
            If iLength = 0 Then
                sTemp = ""
            ElseIf iLength > 0 Then
                ' For example, "abc" in a 10-space buffer puts the null at position 4, so
                ' Substring(0, 3) gives "abc".
                sTemp = sTemp.Substring(0, iLength - 1)
            End If
            GetVBPrivateProfileString = sTemp.Trim
        End If
        Exit Function

GetVBPrivateProfileString_Error:
        ' Any runtime error, such as Space failing on a negative iMaxLen, ends here with an empty
        ' result.
        GetVBPrivateProfileString = ""
        Exit Function

    End Function
    Public Function PutVBPrivateProfileString(sApp As String, sKey As String, sData As String, sFile As String) As Integer
        ' The API returns nonzero on success and zero on failure.
        PutVBPrivateProfileString = WritePrivateProfileString(sApp, sKey, sData, sFile)
    End Function
End Module
