''' <summary>
''' The jobs that talk to the manager through window messages, with a manager window in this
''' process or, where there is none, the manager's executable started with arguments.
''' </summary>
Public Class WindowJobsTests

    ''' <summary>
    ''' A connector registered as the gadget registers it. GadgetHwnd is cleared first, so that a
    ''' connector that an earlier failed test left registered does not refuse this one.
    ''' </summary>
    Private Function Registered(Optional ByVal Callback As Object = Nothing) As Connector
        Call New clsRegistry().SetNumericValue(RegKey, "GadgetHwnd", 0)
        ' RefreshCallback takes any object, and the connector calls its default member, which for
        ' Counter adds one to Calls.
        Registered = New Connector With {.RefreshCallback = Callback}
        Assert.True(Registered.RegisterGadget())
    End Function

    <Fact>
    Public Sub RegisterGadgetTellsTheManagerAndRefusesASecondConnector()
        ' The window's constructor stores its handle in LastHwnd, which is how the connector finds
        ' the manager.
        Using Manager As New ManagerWindow
            Dim Gadget As Connector = Registered()
            Assert.True(ManagerWindow.WaitFor(Function() Manager.Received.Contains("REGISTER")))
            ' REGISTER carries the gadget's window handle in WParam, the same value that the
            ' connector stores as GadgetHwnd.
            Assert.Equal(New clsRegistry().GetNumericValue(RegKey, "GadgetHwnd", 0), Manager.Sender)
            ' While that handle is stored, a second connector's RegisterGadget returns False.
            Assert.False(New Connector().RegisterGadget())
            Gadget.UnregisterGadget()
        End Using
    End Sub

    <Fact>
    Public Sub StatusMessageSetsThePropertiesAndCallsBack()
        Dim Callback As New Counter
        Using Manager As New ManagerWindow
            Dim Gadget As Connector = Registered(Callback)
            Dim GadgetHwnd As Integer = New clsRegistry().GetNumericValue(RegKey, "GadgetHwnd", 0)
            ' One WM_COPYDATA holds several CRLF-separated KEY:value lines, and the whole batch is
            ' expected to raise the callback once.
            Manager.SendDataMessage(GadgetHwnd, "CONNECTION:1" & vbCrLf & "BAT:80" & vbCrLf & "CALLINGSTATE:1" & vbCrLf & "CALLINGNAME:Anna" & vbCrLf & "CLEARTEXT")
            Assert.True(ManagerWindow.WaitFor(Function() Callback.Calls = 1))
            Assert.True(Gadget.IsConnected)
            Assert.Equal(80, Gadget.BatteryStatus)
            Assert.Equal(1, Gadget.CallStatus)
            Assert.Equal("Anna", Gadget.CallerName)
            ' ClearText reads True once and then False, so a clear request is seen by one read
            ' only.
            Assert.True(Gadget.ClearText)
            Assert.False(Gadget.ClearText)
            ' A battery value of 150 leaves BatteryStatus at 80, yet the message still raises the
            ' callback, as Calls reaching 2 shows.
            Manager.SendDataMessage(GadgetHwnd, "BAT:150")
            Assert.True(ManagerWindow.WaitFor(Function() Callback.Calls = 2))
            Assert.Equal(80, Gadget.BatteryStatus)
            Gadget.UnregisterGadget()
        End Using
    End Sub

    <Fact>
    Public Sub UnregisterGadgetTellsTheManagerAndTheConnectorCanRegisterAgain()
        Using Manager As New ManagerWindow
            Dim Gadget As Connector = Registered()
            Gadget.UnregisterGadget()
            Assert.True(ManagerWindow.WaitFor(Function() Manager.Received.Contains("UNREGISTER")))
            ' After UNREGISTER the same connector registers again, and the manager sees REGISTER,
            ' UNREGISTER, REGISTER in that order.
            Assert.True(Gadget.RegisterGadget())
            Assert.True(ManagerWindow.WaitFor(Function() Manager.Received.Count = 3))
            Assert.Equal({"REGISTER", "UNREGISTER", "REGISTER"}, Manager.Received)
            Gadget.UnregisterGadget()
        End Using
    End Sub

    <Fact>
    Public Sub MakeCallSendsTheEntrysNumber()
        Using Manager As New ManagerWindow
            Dim Gadget As Connector = Registered()
            ' An entry with no bracketed number sends nothing; the bracketed "0171 123" goes out
            ' with its space removed.
            Gadget.MakeCall("Anna")
            Gadget.MakeCall("Anna [0171 123]")
            Assert.True(ManagerWindow.WaitFor(Function() Manager.Received.Count = 2))
            Assert.Equal({"REGISTER", "NEWCALL:0171123"}, Manager.Received)
            Gadget.UnregisterGadget()
        End Using
    End Sub

    <Fact>
    Public Sub SendNewMessageSendsNumberAndTextWithNewlinesAsPercentN()
        Using Manager As New ManagerWindow
            Dim Gadget As Connector = Registered()
            ' A text of a single space sends nothing; the umlauts survive, CRLF goes out as %n,
            ' and | joins number and text.
            Gadget.SendNewMessage("Anna [0171 123]", " ")
            Gadget.SendNewMessage("Anna [0171 123]", "Grüße" & vbCrLf & "b")
            Assert.True(ManagerWindow.WaitFor(Function() Manager.Received.Count = 2))
            Assert.Equal({"REGISTER", "NEWMESSAGE:0171123|Grüße%nb"}, Manager.Received)
            Gadget.UnregisterGadget()
        End Using
    End Sub

    <Fact>
    Public Sub CallbuttonsSendOnlyInTheirCallStates()
        Dim Callback As New Counter
        Using Manager As New ManagerWindow
            Dim Gadget As Connector = Registered(Callback)
            Dim GadgetHwnd As Integer = New clsRegistry().GetNumericValue(RegKey, "GadgetHwnd", 0)
            ' In call state 0 Callbutton2 sends nothing; in state 2 Callbutton1 sends nothing and
            ' Callbutton2 is sent; in state 3 Callbutton1 is sent. The callback counts make sure
            ' each state has arrived before the buttons are pressed.
            Gadget.Callbutton2()
            Manager.SendDataMessage(GadgetHwnd, "CALLINGSTATE:2")
            Assert.True(ManagerWindow.WaitFor(Function() Callback.Calls = 1))
            Gadget.Callbutton1()
            Gadget.Callbutton2()
            Manager.SendDataMessage(GadgetHwnd, "CALLINGSTATE:3")
            Assert.True(ManagerWindow.WaitFor(Function() Callback.Calls = 2))
            Gadget.Callbutton1()
            Assert.True(ManagerWindow.WaitFor(Function() Manager.Received.Count = 3))
            Assert.Equal({"REGISTER", "CALLBUTTON2", "CALLBUTTON1"}, Manager.Received)
            Gadget.UnregisterGadget()
        End Using
    End Sub

    <Fact>
    Public Sub ShowJobsSendTheirWords()
        Using Manager As New ManagerWindow
            Dim Gadget As Connector = Registered()
            Gadget.ShowInbox()
            Gadget.ShowMissedCalls()
            Gadget.RunMultiSync()
            Gadget.ToggleConnection()
            Gadget.ShowControlPhone()
            Gadget.ShowWindow()
            Assert.True(ManagerWindow.WaitFor(Function() Manager.Received.Count = 7))
            ' Each show job sends one word, and the words arrive in call order.
            Assert.Equal({"REGISTER", "SHOWINBOX", "SHOWMISSEDCALLS", "MULTISYNC", "TOGGLECONNECTION", "CONTROLPHONE", "SHOW"}, Manager.Received)
            Gadget.UnregisterGadget()
        End Using
    End Sub

    ''' <summary>
    ''' With no manager window, the jobs start PathToExe: here a script that appends its arguments
    ''' to a file, written as a Windows path.
    ''' </summary>
    <Fact>
    Public Sub WithoutWindowTheJobsStartTheManagerWithArguments()
        Dim UserFolder As String = NewProfile("Phone")
        Dim Record As String = Path.Combine(UserFolder, "record.txt")
        File.WriteAllText(Path.Combine(UserFolder, "record.sh"), "#!/bin/sh" & vbLf & "echo ""$@"" >> """ & Record & """" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(UserFolder, "record.sh") & """").WaitForExit()
        Dim Settings As New clsRegistry
        Settings.SetStringValue(RegKey, "PathToExe", UserFolder & "\record.sh")
        ' LastHwnd 0 means no manager window, so each job starts PathToExe with key=value
        ' arguments instead of sending a message.
        Settings.SetNumericValue(RegKey, "LastHwnd", 0)
        Dim Callback As New Counter
        Dim Gadget As New Connector With {.RefreshCallback = Callback}
        ' The script runs as a separate process, so each check waits for the record file to reach
        ' the line count instead of reading it at once.
        Dim Recorded As Func(Of Integer, Boolean) = Function(Count) File.Exists(Record) AndAlso File.ReadAllLines(Record).Length = Count
        Gadget.MakeCall("Anna [0171 123]")
        Assert.True(ManagerWindow.WaitFor(Function() Recorded(1)))
        Gadget.SendNewMessage("0171123", "a b")
        Assert.True(ManagerWindow.WaitFor(Function() Recorded(2)))
        ' SaveSentMessages=0 in the user's settings.dat drops savetosent=1, which the first
        ' message carried by default.
        File.WriteAllText(Path.Combine(UserFolder, "settings.dat"), "[Main]" & vbCrLf & "SaveSentMessages=0")
        Gadget.SendNewMessage("0171123", "a b")
        Assert.True(ManagerWindow.WaitFor(Function() Recorded(3)))
        Assert.Equal({"action=dial flags=fromgadget number=0171123",
                      "action=sendmessage savetosent=1 flags=fromgadget number=0171123 text=a b",
                      "action=sendmessage flags=fromgadget number=0171123 text=a b"}, File.ReadAllLines(Record))
        ' ParseMessage works without registering: MISSEDCALLS:3 sets MissedCalls and calls back,
        ' ShowMissedCalls sets it to 0 and calls back again, so Calls is 2 and the launches above
        ' raised none.
        Gadget.ParseMessage("MISSEDCALLS:3")
        Gadget.ShowMissedCalls()
        Assert.Equal(0, Gadget.MissedCalls)
        Assert.Equal(2, Callback.Calls)
    End Sub

    ''' <summary>
    ''' A profile with a password opens only while the manager's window is found.
    ''' </summary>
    <Fact>
    Public Sub PasswordProfileOpensOnlyWithTheManagersWindow()
        ' ProfileData holds the user, the password and a flag joined by Chr(255); the phonebook
        ' key is the password followed by the bracket digits, "secret" and "4711".
        Dim UserFolder As String = NewProfile("Phone [4711]", "ProfileData=" & ProfileData("Phone [4711]" & Chr(255) & "secret" & Chr(255) & "1"))
        WriteCrypted(Path.Combine(UserFolder, "Phonebook.dat"), Phonebook, "secret4711")
        Call New clsRegistry().SetNumericValue(RegKey, "LastHwnd", 0)
        ' With LastHwnd 0 no manager window is found, so the password profile stays shut and
        ' Contacts gives "".
        Assert.Equal("", New Connector().Contacts)
        Using Manager As New ManagerWindow
            ' Once a manager window has stored its handle in LastHwnd, a new connector opens the
            ' same profile.
            Assert.Equal(PhonebookList, New Connector().Contacts)
        End Using
    End Sub

End Class
