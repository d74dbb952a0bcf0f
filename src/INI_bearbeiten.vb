''' <summary>
''' Reads and writes single values in INI files through the Windows private-profile API. The file
''' path is passed on every call rather than kept in module state. Reads go through a fixed-size
''' text buffer, and any empty result or runtime error falls back to the caller's default.
''' </summary>
Module INI_bearbeiten

    Private File As String
    Private Field() As String
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFilename As String) As Integer
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFilename As String) As Integer
    Private Declare Function GetPrivateProfileStringUni Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFilename As String) As Integer
    Private Declare Function WritePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpString As String, ByVal lpFilename As String) As Integer
    Private Declare Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFilename As String) As Integer
    Private Declare Function GetPrivateProfileSectionNames Lib "kernel32" Alias "GetPrivateProfileSectionNamesA" (ByVal lpszReturnBuffer As String, ByVal nSize As Integer, ByVal lpFilename As String) As Integer

    Public Sub INISetValue(ByVal Path As String, ByVal Sect As String, ByVal Key As String, ByVal Value As String)
        ' Under the Win32 rules, a Nothing Value deletes the key and a Nothing Key deletes the
        ' whole section.
        WritePrivateProfileString(Sect, Key, Value, Path)
    End Sub

    Public Function INIGetValue(ByVal Path As String, ByVal Sect As String, ByVal Key As String, Optional ByRef DefaultValue As String = "") As String
        On Error GoTo ReturnError
        ' The API writes at most nSize-1 characters plus a terminating zero, so longer values come
        ' back cut to 599 characters.
        Dim Buffer As String = Space(600)
        Dim Result As String
        Dim RetVal As Integer
        ' With an empty default, a missing key makes the call copy nothing and return 0, which leads
        ' to DefaultValue below.
        RetVal = GetPrivateProfileString(Sect, Key, "", Buffer, Len(Buffer), Path)
        ' RetVal counts the copied characters without the terminator, so the space padding is cut
        ' off; the value "abc" gives RetVal 3 and "abc".
        Result = Left(Buffer, RetVal)
        ' A key that exists with an empty value cannot be told apart from a missing key; both
        ' return DefaultValue.
        If Result = "" Then
            INIGetValue = DefaultValue
        Else
            INIGetValue = Result
        End If
        Exit Function
ReturnError:
        INIGetValue = DefaultValue
    End Function

End Module
