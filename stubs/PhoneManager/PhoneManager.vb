''' <summary>
''' Stand-in for the phone manager program, for trying the connector on this machine; it is not
''' the manager. It shows a window titled as the connector looks for and enters it, its launcher,
''' its language file and its sample profile in the registry. It prints each WM_COPYDATA that it
''' gets, and sends each line typed on its standard input to the gadget that registered, "|"
''' standing for the CRLF between lines.
''' </summary>
Public Class PhoneManager
    Inherits Form

    Private Structure COPYDATASTRUCT
        Dim dwData As IntPtr
        Dim cbData As Integer
        Dim lpData As IntPtr
    End Structure

    Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer

    Private Const RegKey As String = "Software\MyPhoneExplorer"
    Private Const WM_COPYDATA As Integer = &H4A

    Private GadgetHwnd As Integer

    ''' <summary>
    ''' Started by the connector, with arguments, it shares the gadget's standard input, so it
    ''' reads none.
    ''' </summary>
    Public Shared Sub Main(ByVal Args() As String)
        Dim Manager As New PhoneManager
        ' The connector needs a Latin-1 locale; the terminal is UTF-8.
        Console.InputEncoding = New UTF8Encoding(False)
        Console.OutputEncoding = New UTF8Encoding(False)
        If Args.Length > 0 Then
            Console.WriteLine("started with: " & String.Join(" ", Args))
        Else
            Dim Reader As New Threading.Thread(
                Sub()
                    Dim Line As String = Console.ReadLine()
                    While Line IsNot Nothing
                        Manager.Invoke(Sub() Manager.Send(Line))
                        Line = Console.ReadLine()
                    End While
                    Manager.Invoke(Sub() Manager.Close())
                End Sub) With {.IsBackground = True}
            Reader.Start()
        End If
        Application.Run(Manager)
    End Sub

    Public Sub New()
        Text = "MyPhoneExplorer"
        ' Messages reach this process only once it has called into the user32 stand-in.
        GetWindowText(0, Space(1), 1)
        ' The launcher, the language files and the sample profile lie in the launcher's folder.
        Dim Folder As String = Environment.GetEnvironmentVariable("PHONEMANAGER_DIR")
        Dim Settings As RegistryKey = Registry.CurrentUser.CreateSubKey(RegKey)
        Settings.SetValue("LastHwnd", Handle.ToInt32, RegistryValueKind.DWord)
        Settings.SetValue("PathToExe", Folder & "\phonemanager")
        Settings.SetValue("Database", Folder & "/profile")
        Settings.SetValue("Language", "English.lng")
        Settings.Flush()
    End Sub

    Private Sub PhoneManager_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Dim Settings As RegistryKey = Registry.CurrentUser.CreateSubKey(RegKey)
        Settings.SetValue("LastHwnd", 0, RegistryValueKind.DWord)
        Settings.Flush()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg = WM_COPYDATA Then
            Dim tData As COPYDATASTRUCT = CType(m.GetLParam(GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
            Dim Data(tData.cbData - 1) As Byte
            Marshal.Copy(tData.lpData, Data, 0, tData.cbData)
            Dim Text As String = Encoding.Default.GetString(Data)
            Console.WriteLine("received: " & Text)
            If Text = "REGISTER" Then GadgetHwnd = m.WParam.ToInt32
            If Text = "UNREGISTER" Then GadgetHwnd = 0
        End If
    End Sub

    ''' <summary>
    ''' Sends the line as UTF-8, as Mono's ANSI marshaling, which the connector reads with, is.
    ''' </summary>
    Private Sub Send(ByVal Line As String)
        Dim Data() As Byte = Encoding.UTF8.GetBytes(Replace(Line, "|", vbCrLf))
        Dim cds As COPYDATASTRUCT
        cds.cbData = Data.Length
        cds.lpData = Marshal.AllocHGlobal(Data.Length)
        Marshal.Copy(Data, 0, cds.lpData, Data.Length)
        Dim hMem As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(cds))
        Marshal.StructureToPtr(cds, hMem, False)
        SendMessage(GadgetHwnd, WM_COPYDATA, Handle.ToInt32, hMem)
        Marshal.FreeHGlobal(cds.lpData)
        Marshal.FreeHGlobal(hMem)
    End Sub

End Class
