''' <summary>
''' The phone manager's side of the window messages: a window titled as the connector looks for,
''' whose handle goes into LastHwnd. It records the text of each WM_COPYDATA that it gets, and
''' sends its own through the connector's Form1.
''' </summary>
Public Class ManagerWindow
    Inherits Form1

    Public Received As New List(Of String)
    Public Sender As Integer

    Public Sub New()
        Text = "MyPhoneExplorer"
        Call New clsRegistry().SetNumericValue(RegKey, "LastHwnd", Handle.ToInt32)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg = &H4A Then
            Sender = m.WParam.ToInt32
            Dim Data(Marshal.ReadInt32(m.LParam, IntPtr.Size) - 1) As Byte
            Marshal.Copy(Marshal.ReadIntPtr(m.LParam, 2 * IntPtr.Size), Data, 0, Data.Length)
            Received.Add(Encoding.Default.GetString(Data))
        End If
    End Sub

    ''' <summary>
    ''' Pumps window messages until Done gives True or five seconds have passed.
    ''' </summary>
    Public Shared Function WaitFor(ByVal Done As Func(Of Boolean)) As Boolean
        Dim Deadline As Date = Now.AddSeconds(5)
        While Not Done() AndAlso Now < Deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return Done()
    End Function

End Class

''' <summary>
''' Stands for the gadget's callback: its default member counts the calls.
''' </summary>
<Reflection.DefaultMember("Count")>
Public Class Counter
    Public Calls As Integer
    Public Sub Count()
        Calls += 1
    End Sub
End Class
