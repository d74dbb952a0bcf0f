''' <summary>
''' Exchanges text strings with other windows through WM_COPYDATA, both receiving and sending them.
''' In WndProc each incoming payload is read as ANSI text of exactly cbData bytes and handed to the
''' Connector given to SetConnector; until SetConnector is called, and again after the form closes,
''' incoming messages are dropped. SendDataMessage does the reverse: it encodes the text with the
''' same ANSI code page (StringToByteArray) and copies it and the descriptor into unmanaged memory.
''' It frees that memory only after the synchronous SendMessage returns.
''' </summary>
Public Class Form1
    Private Structure COPYDATASTRUCT
        Dim dwData As IntPtr
        Dim cbData As Integer
        Dim lpData As IntPtr
    End Structure

    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As IntPtr) As Int32

    Private Const WM_COPYDATA As Integer = &H4A
    Private Const MAX_COPY_LENGTH As Integer = &H80

    Private CDCount As Integer
    ''' <summary>
    ''' For WM_COPYDATA the WParam is the sending window's handle, so this keeps the handle of the
    ''' most recent sender.
    ''' </summary>
    Private hWndSender As Int32
    Private attachedConnector As Connector

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        attachedConnector = Nothing
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' The base handler runs first, and any exception from reading or parsing the payload is
        ' swallowed so it cannot escape the message loop.
        MyBase.WndProc(m)
        Try
            If m.Msg = WM_COPYDATA Then
                Dim tData As COPYDATASTRUCT = CType(m.GetLParam(GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
                Me.hWndSender = CType(m.WParam, Int32)
                ' cbData is a byte count, so exactly that many bytes are read and no terminating
                ' zero is needed.
                Dim message As String = Runtime.InteropServices.Marshal.PtrToStringAnsi(tData.lpData, tData.cbData)
                If Not attachedConnector Is Nothing Then
                    attachedConnector.ParseMessage(message)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SetConnector(ByVal con As Connector)
        attachedConnector = con
    End Sub

    Public Function SendDataMessage(ByVal hWnd As IntPtr, ByVal Message As String) As Integer
        ' This block holds only the COPYDATASTRUCT descriptor; the text itself goes in a separate
        ' allocation at lpData.
        Dim hMem As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(Message.Length + 40)
        Dim cds As COPYDATASTRUCT
        Dim Data() As Byte = StringToByteArray(Message)
        cds.lpData = Runtime.InteropServices.Marshal.AllocHGlobal(Data.Length)
        Runtime.InteropServices.Marshal.Copy(Data, 0, cds.lpData, Data.Length)
        cds.cbData = Data.Length
        cds.dwData = 4
        Runtime.InteropServices.Marshal.StructureToPtr(cds, hMem, False)
        ' SendMessage blocks until the receiver has handled the message, which is why both blocks
        ' can be freed right after it returns.
        Dim result As Integer = SendMessage(hWnd, WM_COPYDATA, Me.Handle, hMem)
        Runtime.InteropServices.Marshal.FreeHGlobal(cds.lpData)
        Runtime.InteropServices.Marshal.FreeHGlobal(hMem)
        Return result
    End Function

End Class
