' Shared helpers for parsing quote-delimited fields, looking up translated text, converting
' between strings and ANSI bytes, and checking paths. pLng finds the language INI file from two
' registry values through GetPath and FileExists and caches that path in mFile. It then reads each
' entry through INIGetValue. The ANSI conversions use the same system code page as Form1's
' WM_COPYDATA marshalling.
Imports System.Runtime.InteropServices

Module mMain

    Public vContacts As String = ""
    Public vSimContacts As String = ""

    Private Declare Sub CopyMemoryByRef Lib "kernel32.dll" Alias "RtlMoveMemory" (ByRef Destination As Integer, ByRef Source As Integer, ByVal Length As Integer)
    Private Declare Sub CopyMemory Lib "kernel32.dll" Alias "RtlMoveMemory" (ByVal Destination As Integer, ByVal Source As Integer, ByVal Length As Integer)

    Public Function GetFirstvalue(ByRef Source As String, Optional ByRef StartChar As String = """", Optional ByRef EndChar As String = """") As String
        On Error GoTo ReturnError
        Dim TempStr As String
        TempStr = Source
        ' Drops everything up to and including the first StartChar: for x "ab" y this leaves ab"
        ' y, and the next line keeps "ab".
        TempStr = Right(TempStr, Len(TempStr) - InStr(1, TempStr, StartChar))
        TempStr = Left(TempStr, InStr(1, TempStr, EndChar) - Len(EndChar))
        GetFirstvalue = TempStr
        Exit Function
' Any runtime error, such as a missing EndChar making the Left length negative, ends here and
' returns Nothing.
ReturnError:
    End Function

    Public Function GetSecondvalue(ByRef Source As String, Optional ByRef Delimeter As String = """") As String
        On Error GoTo ReturnError
        Dim TempPos As Short, iPos As Short
        Dim TempStr As String
        TempStr = Source
        ' Removes the text through the third delimiter, so for "a","b" the remainder is b" and the
        ' result is "b".
        For iPos = 0 To 2
            TempPos = InStr(1, TempStr, Delimeter)
            If TempPos <> 0 Then
                TempStr = Right(TempStr, Len(TempStr) - TempPos)
            Else
                ' Fewer than three delimiters gives an empty string rather than Nothing.
                GetSecondvalue = ""
                Exit Function
            End If
        Next
        TempStr = Left(TempStr, InStr(1, TempStr, Delimeter) - Len(Delimeter))
        GetSecondvalue = TempStr
        Exit Function
ReturnError:
    End Function

    Private mFile As String

    Public Function pLng(ByRef Key As String, ByRef Section As String, ByRef DefaultText As String) As String
        Dim reg As New clsRegistry
        ' The language file path is built once and cached; when the file is missing it is cleared
        ' so the next call tries again.
        If mFile = "" Then
            mFile = GetPath(reg.GetStringValue("Software\MyPhoneExplorer", "PathToExe")) & "\languages\" & reg.GetStringValue("Software\MyPhoneExplorer", "Language")
            If FileExists(mFile) = False Then pLng = DefaultText : mFile = "" : Exit Function
        End If
        pLng = INI_bearbeiten.INIGetValue(mFile, Section, Key, DefaultText)
        If pLng = "" Then pLng = DefaultText
        pLng = Replace(pLng, "&", "") 'Hotkeys entfernen
    End Function

    Public Function VarPtr(ByVal e As Object) As IntPtr
        Dim Pin As GCHandle = GCHandle.Alloc(e, GCHandleType.Pinned)
        Dim Address As IntPtr = Pin.AddrOfPinnedObject
        Pin.Free()
        Return Address
    End Function

    Public Function StringToByteArray(ByRef str As String) As Byte()
        ' Encoding.Default is the system ANSI code page, the same one WndProc's PtrToStringAnsi
        ' uses to decode.
        Return System.Text.Encoding.Default.GetBytes(str)
    End Function

    Public Function ByteArrayToString(ByRef Barr As Byte()) As String
        Return System.Text.Encoding.Default.GetString(Barr)
    End Function

    Public Function GetPath(ByRef File As String) As String
        On Error GoTo ReturnError
        ' For C:\a\b.exe this gives C:\a; with no backslash the length is -1, the call raises an
        ' error, and the result is Nothing.
        GetPath = Left(File, InStrRev(File, "\") - 1)
        Exit Function
ReturnError:
    End Function

    Public Function FileExists(ByVal Filename As String) As Boolean
        On Error Resume Next
        ' Not binds looser than <>, so directories and volumes count as missing; if GetAttr raises
        ' an error because the file is absent, the assignment is skipped and the result stays
        ' False.
        FileExists = Not (GetAttr(Filename) And (vbVolume Or vbDirectory)) <> 0
        On Error GoTo 0
    End Function

End Module
