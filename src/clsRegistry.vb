''' <summary>
''' Reads and writes the settings under HKEY_CURRENT_USER. A value that is set is flushed at once,
''' so that another process that reads it later sees it.
''' </summary>
Public Class clsRegistry

    ''' <summary>
    ''' A missing key or value gives "".
    ''' </summary>
    Public Function GetStringValue(ByVal Key As String, ByVal Name As String) As String
        Dim RegKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Key)
        If RegKey Is Nothing Then Return ""
        GetStringValue = CStr(RegKey.GetValue(Name, ""))
        RegKey.Close()
    End Function

    Public Sub SetStringValue(ByVal Key As String, ByVal Name As String, ByVal Value As String)
        Dim RegKey As RegistryKey = Registry.CurrentUser.CreateSubKey(Key)
        RegKey.SetValue(Name, Value, RegistryValueKind.String)
        RegKey.Flush()
        RegKey.Close()
    End Sub

    ''' <summary>
    ''' A missing key or value gives Default_Renamed.
    ''' </summary>
    Public Function GetNumericValue(ByVal Key As String, ByVal Name As String, ByVal Default_Renamed As Integer) As Integer
        Dim RegKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Key)
        If RegKey Is Nothing Then Return Default_Renamed
        GetNumericValue = CInt(RegKey.GetValue(Name, Default_Renamed))
        RegKey.Close()
    End Function

    Public Sub SetNumericValue(ByVal Key As String, ByVal Name As String, ByVal Value As Integer)
        Dim RegKey As RegistryKey = Registry.CurrentUser.CreateSubKey(Key)
        RegKey.SetValue(Name, Value, RegistryValueKind.DWord)
        RegKey.Flush()
        RegKey.Close()
    End Sub

End Class
