''' <summary>
''' Does the gadget's part, for trying the connector from a terminal: registers a Connector,
''' prints its status on each callback and runs the commands typed on standard input, while it
''' pumps the window messages on the thread that registered.
''' </summary>
Module Example

    Private Gadget As New Connector

    ''' <summary>
    ''' Stands for the gadget's callback function: the connector calls its default member.
    ''' </summary>
    <Reflection.DefaultMember("Refresh")>
    Public Class Callback
        Public Sub Refresh()
            Console.WriteLine("status: IsConnected={0} BatteryStatus={1} SignalStatus={2} OperatorName={3} UnreadMessages={4} MissedCalls={5} CallStatus={6} CallerName={7} CallerNumber={8} CallerPhoto={9} CurrentlySending={10} StatusText={11} StatusPercent={12} ClearText={13}",
                Gadget.IsConnected, Gadget.BatteryStatus, Gadget.SignalStatus, Gadget.OperatorName, Gadget.UnreadMessages, Gadget.MissedCalls, Gadget.CallStatus,
                Gadget.CallerName, Gadget.CallerNumber, Gadget.CallerPhoto, Gadget.CurrentlySending, Gadget.StatusText, Gadget.StatusPercent, Gadget.ClearText)
        End Sub
    End Class

    Sub Main()
        Dim Commands As New Concurrent.BlockingCollection(Of String)
        Dim Command As String = ""
        ' The connector needs a Latin-1 locale; the terminal is UTF-8.
        Console.InputEncoding = New Text.UTF8Encoding(False)
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Gadget.RefreshCallback = New Callback
        Console.WriteLine("RegisterGadget: " & Gadget.RegisterGadget())
        Dim Reader As New Threading.Thread(
            Sub()
                Dim Line As String = Console.ReadLine()
                While Line IsNot Nothing
                    Commands.Add(Line)
                    Line = Console.ReadLine()
                End While
                Commands.Add("quit")
            End Sub) With {.IsBackground = True}
        Reader.Start()
        Do
            Application.DoEvents()
        Loop Until Commands.TryTake(Command, 50) AndAlso Not Run(Command)
    End Sub

    ''' <summary>
    ''' Runs one command and prints what a call that returns something gives. False after quit.
    ''' </summary>
    Private Function Run(ByVal Line As String) As Boolean
        Dim Word As String = Split(Line, " ")(0)
        Dim Rest As String = Mid(Line, Len(Word) + 2)
        Dim Args() As String = Split(Rest, " ", 3)
        Select Case Word
            Case "contacts" : Console.WriteLine(Gadget.Contacts)
            Case "sim" : Console.WriteLine(Gadget.SimContacts)
            Case "canhold" : Console.WriteLine(Gadget.CanHoldCall)
            Case "version" : Console.WriteLine(Gadget.Version)
            Case "lng" : Console.WriteLine(Gadget.Lng(Args(1), Args(2), Args(0)))
            Case "call" : Gadget.MakeCall(Rest)
            Case "sms" : Gadget.SendNewMessage(Split(Rest, "|", 2)(0), Split(Rest, "|", 2)(1))
            Case "inbox" : Gadget.ShowInbox()
            Case "missed" : Gadget.ShowMissedCalls()
            Case "sync" : Gadget.RunMultiSync()
            Case "connect" : Gadget.ToggleConnection()
            Case "phone" : Gadget.ShowControlPhone()
            Case "show" : Gadget.ShowWindow()
            Case "button1" : Gadget.Callbutton1()
            Case "button2" : Gadget.Callbutton2()
            Case "quit" : Gadget.UnregisterGadget() : Return False
            Case Else : Console.WriteLine("commands: contacts, sim, canhold, version, lng <section> <key> <default>, call <entry>, sms <entry>|<text>, inbox, missed, sync, connect, phone, show, button1, button2, quit")
        End Select
        Return True
    End Function

End Module
