''' <summary>
''' Reads and writes the settings under HKEY_CURRENT_USER. A value that is set is flushed at once,
''' so that another process that reads it later sees it.
''' </summary>
Public Class clsRegistry

    ''' <summary>
    ''' A missing key or value gives "".
    ''' </summary>
    Public Function GetStringValue(ByVal Key As String, ByVal Name As String) As String
        Return CStr(GetValue(Key, Name, ""))
    End Function

    Public Sub SetStringValue(ByVal Key As String, ByVal Name As String, ByVal Value As String)
        SetValue(Key, Name, Value, RegistryValueKind.String)
    End Sub

    ''' <summary>
    ''' A missing key or value gives DefaultValue.
    ''' </summary>
    Public Function GetNumericValue(ByVal Key As String, ByVal Name As String, ByVal DefaultValue As Integer) As Integer
        Return CInt(GetValue(Key, Name, DefaultValue))
    End Function

    Public Sub SetNumericValue(ByVal Key As String, ByVal Name As String, ByVal Value As Integer)
        SetValue(Key, Name, Value, RegistryValueKind.DWord)
    End Sub

    Private Function GetValue(ByVal Key As String, ByVal Name As String, ByVal DefaultValue As Object) As Object
        Dim RegKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Key)
        If RegKey Is Nothing Then Return DefaultValue
        GetValue = RegKey.GetValue(Name, DefaultValue)
        RegKey.Close()
    End Function

    Private Sub SetValue(ByVal Key As String, ByVal Name As String, ByVal Value As Object, ByVal Kind As RegistryValueKind)
        Dim RegKey As RegistryKey = Registry.CurrentUser.CreateSubKey(Key)
        RegKey.SetValue(Name, Value, Kind)
        RegKey.Flush()
        RegKey.Close()
    End Sub

End Class
