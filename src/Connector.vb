''' <summary>
''' Connects a gadget to the main application in both directions. Status blocks pushed by the
''' application go through ParseMessage into cached fields, which the gadget reads through read-only
''' properties. Gadget actions go back as text commands, or, when the application window is not
''' found, as a launch of its executable with command-line arguments. RegisterGadget must run first:
''' it creates Form1, publishes its handle under GadgetHwnd and sends REGISTER, and until then
''' SendDataMessage sends nothing and returns 0. After each parsed message the subscribed
''' RefreshCallback object is invoked. Contacts and SimContacts find the last user's folder, check
''' access, load and possibly decrypt a phonebook file, and cache a pipe-joined list until CLEARPB
''' or teardown clears it.
''' </summary>
Public Class Connector

#Region " Private Methodes "

    ''' <summary>
    ''' ANSI variant; it writes the window title into the caller's pre-filled String buffer, which
    ''' is how stored handles are checked before use in RegisterGadget and MyPhoneExplorerWindow.
    ''' </summary>
    Private Declare Function GetWindowText Lib "user32.dll" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal Msg As Integer, ByVal wparam As Integer, ByVal lparam As Integer) As Integer
    ''' <summary>
    ''' Folder of the last-used profile (database root plus the LastUser name). Contacts and
    ''' SimContacts set it, and CheckAccess and LoadDatafile read it, so it must be set before those
    ''' two run; it keeps its previous value if no database root is found.
    ''' </summary>
    Private DataPath As String
    ''' <summary>
    ''' Interprets one pushed status block: each CRLF-separated line is matched against a KEY:value
    ''' prefix, and the value is taken with Mid starting just past the prefix, e.g. "BAT:85" has a
    ''' 4-character prefix so Mid(...,5) yields "85". Unmatched lines are ignored, and fields not
    ''' mentioned keep their previous values, apart from the three reset at the top.
    ''' </summary>
    Public Sub ParseMessage(ByRef Message As String)
        ' Sending text, status text and percent are reset on every message, so they stay set only
        ' while the application keeps repeating them; -1 marks no progress value.
        vCurrentlySending = ""
        vStatusText = ""
        vStatusPercent = -1
        Dim I As Int16
        Dim Temp() As String = Split(Message, vbCrLf)
        Dim MySettings As New clsRegistry
        Dim Tempy As String
        ' Records the raw message, with line breaks turned into spaces, in the registry value
        ' Test; every later log call overwrites it.
        MySettings.SetStringValue("Software\MyPhoneExplorer", "Test", "Connector got Message: " & Now() & " " & Message.Replace(vbCrLf, " "))
        For I = 0 To UBound(Temp)
            ' The ?* pattern needs at least one character after the colon, so an empty CONNECTION:
            ' line leaves the state unchanged.
            If Temp(I) Like "CONNECTION:?*" Then
                ' Connected only when the line ends in 1; any other last character means
                ' disconnected.
                vConnected = (Temp(I) Like "*1")
            ElseIf Temp(I) Like "BAT:?*" Then
                Tempy = Mid(Temp(I), 5)
                If IsNumeric(Tempy) Then
                    ' Values above 100 are dropped and the previous battery level is kept.
                    If CType(Tempy, Short) <= 100 Then vBatStatus = CType(Tempy, Short)
                End If
            ElseIf Temp(I) Like "NET:?*" Then
                Tempy = Mid(Temp(I), 5)
                If IsNumeric(Tempy) Then
                    vSigStatus = CType(Tempy, Short)
                End If
            ElseIf Temp(I) Like "UNREADMSG:?*" Then
                Tempy = Mid(Temp(I), 11)
                If IsNumeric(Tempy) Then
                    vUnreadMessages = CType(Tempy, Short)
                End If
            ElseIf Temp(I) Like "MISSEDCALLS:?*" Then
                Tempy = Mid(Temp(I), 13)
                If IsNumeric(Tempy) Then
                    vMissedCalls = CType(Tempy, Short)
                End If
            ElseIf Temp(I) Like "CALLINGSTATE:?*" Then
                Tempy = Mid(Temp(I), 14)
                If IsNumeric(Tempy) Then
                    vCallStatus = CType(Tempy, Short)
                End If
            ElseIf Temp(I) Like "CALLINGNAME:*" Then
                ' Name and number match with * rather than ?*, so an empty value clears them;
                ' surrounding spaces are trimmed.
                vCallerName = Trim(Mid(Temp(I), 13))
            ElseIf Temp(I) Like "CALLINGNUMBER:*" Then
                vCallerNumber = Trim(Mid(Temp(I), 15))
            ElseIf Temp(I) Like "OPERATOR:*" Then
                vOperator = Mid(Temp(I), 10)
            ElseIf Temp(I) Like "CALLINGPHOTO:*" Then
                vCallerPhoto = Mid(Temp(I), 14)
            ElseIf Temp(I) Like "CURRENTLYSENDING:*" Then
                vCurrentlySending = Mid(Temp(I), 18)
            ElseIf Temp(I) Like "STATUSTEXT:*" Then
                vStatusText = Mid(Temp(I), 12)
            ElseIf Temp(I) Like "STATUSPERCENT:*" Then
                Tempy = Mid(Temp(I), 15)
                If IsNumeric(Tempy) Then
                    vStatusPercent = CType(Tempy, Short)
                End If
            ElseIf Temp(I) = "CLEARPB" Then
                ' CLEARPB empties both phonebook caches so the next Contacts or SimContacts read
                ' reloads from disk.
                vContacts = ""
                vSimContacts = ""
            ElseIf Temp(I) = "CLEARTEXT" Then
                ' Latched until the gadget reads ClearText once.
                vClearText = True
            End If

        Next
        ' Subscribers are notified once per message, after all of its lines have been applied.
        RaiseCallback()
    End Sub

    ''' <summary>
    ''' Calls the default member of the subscribed object through reflection (empty member name with
    ''' InvokeMethod); any exception from the subscriber is swallowed so callers of ParseMessage
    ''' never see it.
    ''' </summary>
    Private Sub RaiseCallback()
        Try
            If Not vRefreshCallback Is Nothing Then
                vRefreshCallback.GetType().InvokeMember("", Reflection.BindingFlags.InvokeMethod, Nothing, vRefreshCallback, Nothing)
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " Public Methodes "

    ''' <summary>
    ''' Any object whose default member can be invoked; setting it to Nothing stops notifications.
    ''' </summary>
    Public Property RefreshCallback() As Object
        Get
            Return vRefreshCallback
        End Get
        Set(ByVal value As Object)
            vRefreshCallback = value
        End Set
    End Property
    ' property to Subscribe to the refreshCallback

    Private vRefreshCallback As Object
    Private vStatusText As String
    Public ReadOnly Property StatusText() As String
        Get
            Return vStatusText
        End Get
    End Property

    Private vStatusPercent As Int16
    Public ReadOnly Property StatusPercent() As Int16
        Get
            Return vStatusPercent
        End Get
    End Property

    Private vClearText As Boolean
    ''' <summary>
    ''' Read-and-clear: returns the flag set by a CLEARTEXT line and resets it, so a second read
    ''' gives False until the next CLEARTEXT.
    ''' </summary>
    Public ReadOnly Property ClearText() As Boolean
        Get
            Dim result As Boolean = vClearText
            vClearText = False
            Return result
        End Get
    End Property


    Private vCurrentlySending As String
    Public ReadOnly Property CurrentlySending() As String
        Get
            Return vCurrentlySending
        End Get
    End Property


    Private vUnreadMessages As Int16
    Public ReadOnly Property UnreadMessages() As Int16
        Get
            Return vUnreadMessages
        End Get
    End Property

    Private vMissedCalls As Int16
    Public ReadOnly Property MissedCalls() As Int16
        Get
            Return vMissedCalls
        End Get
    End Property

    Private vConnected As Boolean
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return vConnected
        End Get
    End Property
    Private vCallerName As String
    Public ReadOnly Property CallerName() As String
        Get
            Return vCallerName
        End Get
    End Property
    Private vCallerNumber As String
    Public ReadOnly Property CallerNumber() As String
        Get
            Return vCallerNumber
        End Get
    End Property
    ''' <summary>
    ''' Numeric state from CALLINGSTATE lines; MakeCall dials only while it is 0, Callbutton1 needs
    ''' it above 2 and Callbutton2 above 0.
    ''' </summary>
    Private vCallStatus As Int16
    Public ReadOnly Property CallStatus() As Int16
        Get
            Return vCallStatus
        End Get
    End Property
    Private vCallerPhoto As String
    Public ReadOnly Property CallerPhoto() As String
        Get
            Return vCallerPhoto
        End Get
    End Property

    ''' <summary>
    ''' Never set above 100, because larger BAT values are discarded in ParseMessage.
    ''' </summary>
    Private vBatStatus As Int16
    Public ReadOnly Property BatteryStatus() As Int16
        Get
            Return vBatStatus
        End Get
    End Property
    Private vSigStatus As Int16
    Public ReadOnly Property SignalStatus() As Int16
        Get
            Return vSigStatus
        End Get
    End Property
    Private vOperator As String
    Public ReadOnly Property OperatorName() As String
        Get
            Return vOperator
        End Get
    End Property
    ''' <summary>
    ''' Forwards to pLng with the argument order changed: DefaultText and Section swap places.
    ''' </summary>
    Public ReadOnly Property Lng(ByVal Key As String, ByVal DefaultText As String, ByVal Section As String) As String
        Get
            Return pLng(Key, Section, DefaultText)
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Version = My.Application.Info.Version.Major & "." & _
             My.Application.Info.Version.Minor & "." & _
             My.Application.Info.Version.Revision
        End Get
    End Property
    ''' <summary>
    ''' Returns False only when the last user's settings.dat has IsAndroid=1 in section Main; a
    ''' missing registry value, LastUser or setting all give True.
    ''' </summary>
    Public ReadOnly Property CanHoldCall() As Boolean
        Get
            Dim DataBase As String
            Dim MySettings As New clsRegistry
            Dim User As String
            DataBase = MySettings.GetStringValue("Software\MyPhoneExplorer", "Database")
            ' Falls back to the roaming application-data folder when the registry has no Database
            ' path.
            If DataBase = "" Then DataBase = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            If DataBase <> "" Then
                DataBase = DataBase & "\MyPhoneExplorer"
                User = INI_bearbeiten.INIGetValue(DataBase & "\general.ini", "Main", "LastUser", "")
                If User <> "" Then
                    If INI_bearbeiten.INIGetValue(DataBase & "\" & User & "\settings.dat", "Main", "IsAndroid", "") = "1" Then Return False
                End If
            End If
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Builds the number list from the last user's Phonebook.dat as entries like "First Last
    ''' [number]" joined with |, caching it in vContacts. A cached list is returned only while
    ''' CheckAccess still passes; any failure clears the cache and returns an empty string.
    ''' </summary>
    Public ReadOnly Property Contacts() As String
        Get
            Dim Entries() As String
            Dim cntr As Integer
            Dim SplittedLine() As String
            Dim CurName As String
            Dim I As Integer
            Dim CurNumber As String
            Dim NumberCount As Short
            Dim DataBase As String
            Dim MySettings As New clsRegistry
            Dim Pass, LastUser, ReadErr, FirstType, CurType As String
            CurName = ""
            Pass = ""
            FirstType = ""
            ReadErr = ""
            MySettings.SetStringValue("Software\MyPhoneExplorer", "Test", "get Contacts: " & Now())
            DataBase = MySettings.GetStringValue("Software\MyPhoneExplorer", "Database")
            If DataBase = "" Then DataBase = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            If DataBase <> "" Then
                DataBase = DataBase & "\MyPhoneExplorer"
                LastUser = INI_bearbeiten.INIGetValue(DataBase & "\general.ini", "Main", "LastUser", "")
                MySettings.SetStringValue("Software\MyPhoneExplorer", "Test", "Last User: " & Now() & LastUser)
                If LastUser = "" Then
                    ReadErr = "LastUser failed"
                    ' Without a last user there is no profile folder to read, so the cache is
                    ' cleared and "" returned.
                    GoTo DATAERROR
                End If
                DataPath = DataBase & "\" & LastUser
            End If

            If vContacts <> "" Then
                ' CheckAccess also fills Pass here, though the cached path does not use it.
                If CheckAccess(Pass) Then Return vContacts
            End If
            ' Index of the last filled entry; -1 means no entry yet.
            cntr = -1
            If Not CheckAccess(Pass) Then
                ReadErr = "CheckAccess failed"
            Else
                Dim Lines() As String
                ' The file is decrypted with the profile password plus the bracketed part of the
                ' folder name (see LoadDatafile), then split into vCard-style lines.
                Lines = Split(LoadDatafile(DataPath & "\Phonebook.dat", GetFilename(DataPath), Pass), vbCrLf)
                ' A result without any line break, including an empty load after failed
                ' decryption, counts as no data.
                If UBound(Lines) < 1 Then
                    ReadErr = "No lines in File " & Lines(0)
                Else
                    ' Sized to the line count, an upper bound since at most one entry is made per
                    ' line.
                    ReDim Entries(UBound(Lines))
                    For I = 0 To UBound(Lines)
                        If InStr(1, Lines(I), ":") Then
                            ' An N line starts a new contact: the number counter and first type
                            ' reset, and "Last;First" is reordered, e.g. N:Doe;John gives "John
                            ' Doe".
                            If Lines(I) Like "N:*" Or Lines(I) Like "N;*" Then
                                NumberCount = 0
                                FirstType = ""
                                CurName = ""
                                SplittedLine = Split(Decodeline(Lines(I)), ";")
                                If UBound(SplittedLine) > 0 Then
                                    CurName = Trim(SplittedLine(1) & " " & SplittedLine(0))
                                Else
                                    CurName = SplittedLine(0)
                                End If
                            ElseIf Lines(I) Like "TEL:*" Or Lines(I) Like "TEL;*" Then
                                CurType = ""
                                CurNumber = Replace(Decodeline(Lines(I)), " ", "")
                                ' TEL lines before any N line, or whose number is empty after
                                ' removing spaces, are skipped.
                                If CurNumber <> "" And CurName <> "" Then
                                    NumberCount = NumberCount + 1
                                    cntr = cntr + 1
                                    Entries(cntr) = CurName & " [" & CurNumber & "]"
                                    If Len(Lines(I)) > 7 Then
                                        ' Characters 4 to 7 hold the type parameter, e.g.
                                        ' "TEL;CELL:123" gives ";CEL" and type ;M; lines of 7
                                        ' characters or fewer, or other types, get no suffix.
                                        Select Case Mid(Lines(I), 4, 4)
                                            Case ";CEL"
                                                CurType = ";M"
                                            Case ";HOM"
                                                CurType = ";H"
                                            Case ";WOR"
                                                CurType = ";W"
                                            Case ";FAX"
                                                CurType = ";F"
                                        End Select
                                    End If
                                    ' The suffix is added only when a contact has two or more
                                    ' numbers: the first number's type is held back and appended
                                    ' to its entry when the second arrives. CELL 111 and HOME 222
                                    ' give "John Doe [111];M" and "John Doe [222];H", while a
                                    ' single number stays "John Doe [111]".
                                    If NumberCount = 1 Then
                                        FirstType = CurType
                                    ElseIf NumberCount = 2 Then
                                        Entries(cntr - 1) = Entries(cntr - 1) & FirstType
                                        Entries(cntr) = Entries(cntr) & CurType
                                    Else
                                        Entries(cntr) = Entries(cntr) & CurType
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' Trims the unused slots so no empty strings reach QuickSort or the joined
                    ' list.
                    If cntr > -1 Then
                        ReDim Preserve Entries(cntr)
                        QuickSort(Entries, 0, 0, True)
                        vContacts = Join(Entries, "|")
                        MySettings.SetStringValue("Software\MyPhoneExplorer", "Test", "Contacts(v4) read at: " & Now() & " LenData=" & Len(vContacts) & " LenLines=" & UBound(Lines))
                        Return vContacts
                    End If
                End If
            End If
' Shared exit for every failure path, including a file with no usable entries; clearing the cache
' makes the next call reload.
DATAERROR:
            vContacts = ""
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Same folder lookup, access check and caching as Contacts, but for SimPhonebook.dat, whose
    ''' loaded text is also UTF-8 decoded and which holds one quoted entry per line.
    ''' </summary>
    Public ReadOnly Property SimContacts() As String
        Get
            Dim Lines() As String
            Dim Pass, DataBase, User, Name, Number, CurType As String
            Dim I As Integer
            Dim MySettings As New clsRegistry
            Pass = ""
            DataBase = MySettings.GetStringValue("Software\MyPhoneExplorer", "Database")
            If DataBase = "" Then DataBase = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            If DataBase <> "" Then
                DataBase = DataBase & "\MyPhoneExplorer"
                User = INI_bearbeiten.INIGetValue(DataBase & "\general.ini", "Main", "LastUser", "")
                If User = "" Then GoTo DATAERROR3
                DataPath = DataBase & "\" & User
            End If
            If vSimContacts <> "" Then
                If CheckAccess(Pass) Then Return vSimContacts
            End If
            If Not CheckAccess(Pass) Then
                GoTo DATAERROR3
            End If
            Lines = Split(mUTF_QP.DecodeUTF8(LoadDatafile(DataPath & "\SimPhonebook.dat", GetFilename(DataPath), Pass)), vbCrLf)
            ' Fewer than two lines after splitting counts as no data; the empty line left by a
            ' final CRLF is dropped only afterwards.
            If UBound(Lines) < 1 Then
                GoTo DATAERROR3
            End If
            If Lines(UBound(Lines)) = "" Then ReDim Preserve Lines(UBound(Lines) - 1)
            Dim Entries As String()
            ReDim Entries(UBound(Lines))
            For I = 0 To UBound(Lines)
                Number = GetSecondvalue(Lines(I), Chr(34))
                Name = GetFirstvalue(Lines(I), Chr(34), Chr(34))
                ' A two-character /M, /H, /W, /F or /O suffix is cut off and turned into the same
                ' ;M-style type Contacts uses, with /O giving no type; e.g. "0123/H" becomes
                ' "0123" with ";H".
                Select Case Right(Number, 2)
                    Case "/M"
                        CurType = ";M"
                        Number = Left(Number, Len(Number) - 2)
                    Case "/H"
                        CurType = ";H"
                        Number = Left(Number, Len(Number) - 2)
                    Case "/W"
                        CurType = ";W"
                        Number = Left(Number, Len(Number) - 2)
                    Case "/F"
                        CurType = ";F"
                        Number = Left(Number, Len(Number) - 2)
                    Case "/O"
                        CurType = ""
                        Number = Left(Number, Len(Number) - 2)
                    Case Else
                        CurType = ""
                End Select
                ' Unlike Contacts, every entry gets its type suffix, and Number comes before the
                ' brackets with Name inside them.
                Entries(I) = Trim(Number) & " [" & Trim(Name) & "]" & CurType
            Next
            ' As in Contacts, entries go through QuickSort before being joined with |.
            QuickSort(Entries, 0, 0, True)
            vSimContacts = Join(Entries, "|")
            MySettings.SetStringValue("Software\MyPhoneExplorer", "Test", "SimContacts read at: " & Now() & " LenData=" & Len(vSimContacts) & " LenLines=" & UBound(Lines))
            Return vSimContacts
DATAERROR3:
            vSimContacts = ""
            Return ""
        End Get
    End Property

    ' call one of these depending on MPE operation to perform
    Public Function ShowMissedCalls()
        Dim HWND As Integer
        On Error Resume Next
        ' When the application window is missing nothing is launched; the missed-call count is
        ' zeroed locally and subscribers are refreshed instead.
        HWND = MyPhoneExplorerWindow()
        If HWND Then
            SendDataMessage(HWND, "SHOWMISSEDCALLS")
        Else
            vMissedCalls = 0
            RaiseCallback()
        End If
    End Function
    ''' <summary>
    ''' The actions below share one pattern: if the application window is found a text command is
    ''' sent to it, otherwise the executable stored under PathToExe is launched with arguments
    ''' naming the action. On Error Resume Next makes every failure silent.
    ''' </summary>
    Public Function ShowInbox()
        Dim pathtoexe As String
        Dim MySettings As New clsRegistry
        Dim HWND As Integer
        On Error Resume Next
        HWND = MyPhoneExplorerWindow()
        If HWND Then
            SendDataMessage(HWND, "SHOWINBOX")
        Else
            pathtoexe = MySettings.GetStringValue("Software\MyPhoneExplorer", "PathToExe")
            If FileExists(pathtoexe) Then
                Shell(pathtoexe, AppWinStyle.NormalFocus, False, -1)
            End If
        End If


    End Function
    Public Function RunMultiSync()
        Dim HWND As Integer
        Dim pathtoexe As String
        Dim MySettings As New clsRegistry
        On Error Resume Next
        HWND = MyPhoneExplorerWindow()
        If HWND Then
            SendDataMessage(HWND, "MULTISYNC")
        Else
            pathtoexe = MySettings.GetStringValue("Software\MyPhoneExplorer", "PathToExe")
            If FileExists(pathtoexe) Then
                Shell(pathtoexe & " action=sync flags=fromgadget syncitem=multi", AppWinStyle.NormalFocus, False, -1)
            End If
        End If
    End Function

    Public Function ToggleConnection()
        Dim pathtoexe As String
        Dim HWND As Integer
        Dim MySettings As New clsRegistry
        On Error Resume Next
        HWND = MyPhoneExplorerWindow()
        ' Compares with 0 explicitly; the If HWND form elsewhere behaves the same, since any
        ' non-zero Integer is True.
        If HWND <> 0 Then
            SendDataMessage(HWND, "TOGGLECONNECTION")
        Else
            pathtoexe = MySettings.GetStringValue("Software\MyPhoneExplorer", "PathToExe")
            If FileExists(pathtoexe) Then
                Shell(pathtoexe & " action=connect flags=fromgadget", AppWinStyle.NormalFocus, False, -1)
            End If
        End If
    End Function


    Public Function ShowControlPhone()
        Dim pathtoexe As String
        Dim HWND As Integer
        Dim MySettings As New clsRegistry
        On Error Resume Next
        HWND = MyPhoneExplorerWindow()
        If HWND Then
            SendDataMessage(HWND, "CONTROLPHONE")
        Else
            pathtoexe = MySettings.GetStringValue("Software\MyPhoneExplorer", "PathToExe")
            If FileExists(pathtoexe) Then
                Shell(pathtoexe & " action=phonecontrol flags=fromgadget", AppWinStyle.NormalFocus, False, -1)
            End If
        End If
    End Function


    Public Function ShowWindow()
        Dim pathtoexe As String
        Dim HWND As Integer
        Dim MySettings As New clsRegistry
        On Error Resume Next
        HWND = MyPhoneExplorerWindow()
        If HWND Then
            SendDataMessage(HWND, "SHOW")
        Else
            pathtoexe = MySettings.GetStringValue("Software\MyPhoneExplorer", "PathToExe")
            If FileExists(pathtoexe) Then
                Shell(pathtoexe, AppWinStyle.NormalFocus, False, -1)
            End If
        End If
    End Function


    ''' <summary>
    ''' Accepts a bare number or a list entry like "John Doe [+49 123]", taking the bracketed text
    ''' when GetFirstvalue finds it and removing spaces, which gives "+49123".
    ''' </summary>
    Public Function MakeCall(ByVal Number As String)
        Dim tempy As String
        Dim pathtoexe As String
        Dim HWND As Integer
        Dim MySettings As New clsRegistry
        On Error Resume Next
        tempy = GetFirstvalue(Number, "[", "]")
        If tempy <> "" Then
            Number = tempy
        End If
        Number = Replace(Number, " ", "")
        ' Dials only while no call is in progress (state 0) and the cleaned number passes
        ' IsNumeric; otherwise the request is dropped without feedback.
        If vCallStatus = 0 And IsNumeric(Number) Then
            HWND = MyPhoneExplorerWindow()
            If HWND <> 0 Then
                SendDataMessage(HWND, "NEWCALL:" & Number)
            Else
                pathtoexe = MySettings.GetStringValue("Software\MyPhoneExplorer", "PathToExe")
                If FileExists(pathtoexe) Then
                    Shell(pathtoexe & " action=dial flags=fromgadget number=" & Number, AppWinStyle.NormalFocus, False, -1)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Number is cleaned as in MakeCall; line breaks in Text become %n so the message fits one
    ''' command or one argument.
    ''' </summary>
    Public Function SendNewMessage(ByVal Number As String, ByVal Text As String)
        Dim tempy, pathtoexe As String
        Dim HWND As Integer
        Dim MySettings As New clsRegistry
        tempy = GetFirstvalue(Number, "[", "]")
        If tempy <> "" Then Number = tempy
        Number = Replace(Number, " ", "")
        Text = Replace(Text, vbCrLf, "%n")
        ' Error suppression starts only here, so failures while cleaning the inputs still reach
        ' the caller.
        On Error Resume Next
        ' Whitespace-only text or a non-numeric number sends nothing.
        If IsNumeric(Number) And Trim(Text) <> "" Then
            HWND = MyPhoneExplorerWindow()
            If HWND Then
                SendDataMessage(HWND, "NEWMESSAGE:" & Number & "|" & Text)
            Else
                pathtoexe = MySettings.GetStringValue("Software\MyPhoneExplorer", "Database")
                If pathtoexe = "" Then pathtoexe = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                Dim AddStore As Boolean = False
                If pathtoexe <> "" Then
                    pathtoexe = pathtoexe & "\MyPhoneExplorer\"
                    ' Reads SaveSentMessages from the last user's settings.dat; anything other
                    ' than "0", including a missing value, adds savetosent=1.
                    AddStore = Not (INI_bearbeiten.INIGetValue(pathtoexe & INI_bearbeiten.INIGetValue(pathtoexe & "general.ini", "Main", "LastUser", "") & "\settings.dat", "Main", "SaveSentMessages", "") = "0")
                End If

                pathtoexe = MySettings.GetStringValue("Software\MyPhoneExplorer", "PathToExe")

                If FileExists(pathtoexe) Then
                    ' Double quotes in the text become apostrophes so the quoted text= argument is
                    ' not cut short.
                    Shell(pathtoexe & " action=sendmessage " & IIf(AddStore, "savetosent=1 ", "") & "flags=fromgadget number=" & Number & " text=""" & Replace(Text, """", "'") & """", AppWinStyle.NormalFocus, False, -1)
                End If
            End If
        End If
    End Function
    Public Sub Callbutton1()
        Dim HWND As Integer
        ' Forwarded only while registered (DummyHwnd set) and the application window is found;
        ' neither call button launches the application.
        If vCallStatus > 2 And DummyHwnd <> 0 Then
            HWND = MyPhoneExplorerWindow()
            If HWND Then
                SendDataMessage(HWND, "CALLBUTTON1")
            End If
        End If
    End Sub
    Public Sub Callbutton2()
        Dim HWND As Integer
        If vCallStatus > 0 And DummyHwnd <> 0 Then
            HWND = MyPhoneExplorerWindow()
            If HWND Then
                SendDataMessage(HWND, "CALLBUTTON2")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs the same teardown as Class_Terminate; afterwards RegisterGadget can register again.
    ''' </summary>
    Public Sub UnregisterGadget()
        Class_Terminate()
    End Sub

    ''' <summary>
    ''' Owns the window whose handle is published as GadgetHwnd; SendDataMessage delegates to it,
    ''' and it exists only between RegisterGadget and teardown.
    ''' </summary>
    Private Form1 As Form1
    ''' <summary>
    ''' Handle of Form1 as an Integer; 0 means not registered, which Callbutton1, Callbutton2 and
    ''' Class_Terminate test.
    ''' </summary>
    Dim DummyHwnd As Integer

    ''' <summary>
    ''' Returns True when this instance is or becomes the registered connector, and False when the
    ''' handle stored under GadgetHwnd belongs to a window whose title contains the connector-window
    ''' marker, meaning another connector holds it.
    ''' </summary>
    Public Function RegisterGadget() As Boolean

        Dim MySettings As New clsRegistry
        Dim HWND As Integer
        Dim Buffer As String
        HWND = MySettings.GetNumericValue("Software\MyPhoneExplorer", "GadgetHwnd", 0)
        ' A repeated call on an already registered instance returns early without creating a
        ' second window.
        If HWND = DummyHwnd And DummyHwnd <> 0 Then Return True
        Buffer = Space(256)
        ' If the stored handle no longer names such a window, the marker is not found and this
        ' instance takes over.
        GetWindowText(HWND, Buffer, 256)
        If InStr(1, Buffer, "myphoneexplorer_vista_gadget_connectorwindow") Then
            Return False
        End If
        Form1 = New Form1()
        DummyHwnd = Form1.Handle.ToInt32
        Form1.SetConnector(Me)
        ' Publishes the new handle before REGISTER is announced.
        MySettings.SetNumericValue("Software\MyPhoneExplorer", "GadgetHwnd", DummyHwnd)
        HWND = MyPhoneExplorerWindow()

        MySettings.SetStringValue("Software\MyPhoneExplorer", "Test", "Connector Registred at: " & Now() & " " & HWND)
        ' Registration succeeds even when the application is not running; REGISTER is then simply
        ' not sent.
        If HWND Then SendDataMessage(HWND, "REGISTER")
        Return True
    End Function

    ''' <summary>
    ''' Returns the handle stored under LastHwnd only if that window's title contains the
    ''' application name in any letter case, else 0, so a stale or reused handle is not messaged;
    ''' every action method relies on this check.
    ''' </summary>
    Private Function MyPhoneExplorerWindow() As Integer
        Dim MySettings As New clsRegistry
        Dim HWND As Integer
        Dim Buffer As String
        HWND = MySettings.GetNumericValue("Software\MyPhoneExplorer", "LastHwnd", 0)
        Buffer = Space(256)

        GetWindowText(HWND, Buffer, 256)
        If InStr(1, LCase(Buffer), "myphoneexplorer") Then
            MyPhoneExplorerWindow = HWND
        Else
            MyPhoneExplorerWindow = 0
        End If
    End Function

    ''' <summary>
    ''' Returns 0 without sending when no Form1 exists, i.e. before RegisterGadget or after
    ''' teardown; otherwise returns Form1's result.
    ''' </summary>
    Public Function SendDataMessage(ByRef hwnd As Integer, ByRef Message As String) As Integer
        If Form1 Is Nothing Then
            Return 0
        Else
            Return Form1.SendDataMessage(CType(hwnd, IntPtr), Message)
        End If
    End Function

#End Region

#Region " Private"
    ''' <summary>
    ''' The callback is dropped first so no refresh fires during teardown, and UNREGISTER is sent
    ''' before Form1 closes. When not registered, only the callback is cleared.
    ''' </summary>
    Private Sub Class_Terminate()
        Dim HWND As Integer
        Dim DataHwnd As Integer
        Dim MySettings As New clsRegistry
        vRefreshCallback = Nothing
        ' Keeps the old handle for the log line written after DummyHwnd is reset.
        DataHwnd = DummyHwnd
        If DummyHwnd Then
            Form1.SetConnector(Nothing)
            vContacts = ""
            vSimContacts = ""
            HWND = MyPhoneExplorerWindow()
            If HWND <> 0 Then SendDataMessage(HWND, "UNREGISTER")
            Form1.Close()
            DummyHwnd = 0
            MySettings.SetStringValue("Software\MyPhoneExplorer", "Test", "Connector Terminated at: " & Now() & " " & HWND & "/" & DataHwnd)
        End If
    End Sub

    ''' <summary>
    ''' Repeating-key XOR: on encryption each character is XORed with the next key character,
    ''' wrapping to the key start, and written as two hex digits; code 0x41 with key byte 0x03 gives
    ''' "42". With Encrypt False the input is read as hex pairs, one character per pair.
    ''' </summary>
    Private Function Crypt(ByRef Inp As String, Optional ByRef Key As String = "YOUR_PROFILE_KEY", Optional ByRef Encrypt As Boolean = True) As String
        Dim HexByte As String
        Dim CryptByte As Integer
        Dim Zaehler As Short
        Dim Out As String
        Dim KeyByte, PlainByte As Integer
        Dim KeyCounter As Short
        Out = ""
        For Zaehler = 1 To Len(Inp)
            KeyCounter = KeyCounter + 1
            If KeyCounter > Len(Key) Then KeyCounter = 1
            KeyByte = Asc(Mid(Key, KeyCounter, 1))
            If Encrypt Then
                PlainByte = Asc(Mid(Inp, Zaehler, 1))
                CryptByte = PlainByte Xor KeyByte
                HexByte = Hex(CryptByte)
                ' Padding to two digits lets decoding read fixed-width pairs.
                If Len(HexByte) < 2 Then HexByte = "0" & HexByte
                Out = Out & HexByte
            Else
                ' Stops after Len \ 2 pairs; the key counter has advanced once per pair, keeping
                ' key positions aligned with encryption.
                If Zaehler > Len(Inp) \ 2 Then Exit For
                CryptByte = CByte("&H" & Mid(Inp, Zaehler * 2 - 1, 2))
                PlainByte = CryptByte Xor KeyByte
                Out = Out & Chr(PlainByte)
            End If
        Next
        Crypt = Out
    End Function

    ''' <summary>
    ''' Finds the password for the folder name of DataPath and decides access. Records of three
    ''' Chr(255)-separated fields, user first and password second, are XOR-encoded in ProfileData of
    ''' settings.dat and in the CRLF-separated registry value Users, checked in that order. The
    ''' password comes back through the ByRef argument; access is granted when it is empty, or when
    ''' it is set and the application window is found.
    ''' </summary>
    Private Function CheckAccess(ByRef Password As String) As Boolean
        Dim Users() As String
        Dim MySettings As New clsRegistry
        Dim User, Temp() As String
        Dim I As Int16
        Dim TempUser As String
        TempUser = GetFilename(DataPath)
        Temp = Split(Crypt(INI_bearbeiten.INIGetValue(DataPath & "\settings.dat", "Main", "ProfileData", ""), "YOUR_PROFILE_KEY", False), Chr(255))
        ' Exactly three fields and a matching user name are needed; anything else falls through to
        ' the registry list.
        If UBound(Temp) = 2 AndAlso TempUser = Temp(0) Then
            Password = Temp(1)
            GoTo ACORRECT
        End If

        User = MySettings.GetStringValue("Software\MyPhoneExplorer", "Users")
        If User <> "" Then
            Users = Split(Crypt(User, "YOUR_PROFILE_KEY", False), vbCrLf)
            For I = 0 To UBound(Users)
                Temp = Split(Users(I), Chr(255))
                If UBound(Temp) = 2 AndAlso TempUser = Temp(0) Then
                    Password = Temp(1)
                    Exit For
                End If

            Next
        End If


ACORRECT:
        ' With no matching record Password keeps the value passed in, which both callers set to
        ' "", so access is granted.
        If Password = "" Then
            Return True
        Else
            If MyPhoneExplorerWindow() Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the file as text: plain files as read, crypted_v2 files decrypted, files starting
    ''' with crypted plus Chr(255) as "". Missing or zero-length files also return "".
    ''' </summary>
    Private Function LoadDatafile(ByRef File As String, ByRef UserID As String, ByVal Password As String) As String

        Dim FileHandle As Int16
        Dim Data() As Byte
        Dim CryptData() As Byte
        Dim LoadCrypto As clsCrypt
        LoadDatafile = ""

        If FileExists(File) Then
            ' A length of 0 converts to False, so empty files are never opened.
            If FileLen(File) Then
                FileHandle = FreeFile()
                FileOpen(FileHandle, File, OpenMode.Binary)
                ' The whole file is read into one byte array sized from LOF.
                ReDim Data(LOF(FileHandle) - 1)
                FileGet(FileHandle, Data)
                FileClose(FileHandle)

                LoadCrypto = New clsCrypt
                If BeginsWith(Data, "crypted_v2" & Chr(255)) Then
                    ' Drops the 11-byte header (ten letters plus Chr(255)); the copy length
                    ' Data.Length - 11 equals the new array size.
                    ReDim CryptData(UBound(Data) - 11)
                    Array.ConstrainedCopy(Data, 11, CryptData, 0, Data.Length - 11)
                    ' The key is the password followed by the bracketed part of UserID; when
                    ' Decrypt reports failure the result stays "".
                    If LoadCrypto.Decrypt(CryptData, Password & GetFirstvalue(UserID, "[", "]")) Then
                        LoadDatafile = ByteArrayToString(CryptData)
                    End If

                    LoadCrypto.Unload()
                ElseIf BeginsWith(Data, "crypted" & Chr(255)) Then

                Else
                    LoadDatafile = ByteArrayToString(Data)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Compares the leading bytes, read as characters, with Check; an array shorter than Check
    ''' returns the default False.
    ''' </summary>
    Private Function BeginsWith(ByRef Data() As Byte, ByRef Check As String) As Boolean
        Dim lp As Int16

        If UBound(Data) - LBound(Data) + 1 >= Len(Check) Then
            For lp = 1 To Len(Check)
                If Chr(Data(LBound(Data) + lp - 1)) <> Mid(Check, lp, 1) Then Return False
            Next lp
            BeginsWith = True
        End If
    End Function

    ''' <summary>
    ''' Returns the text after the last separator, e.g. "C:\Data\User1" gives "User1"; with no
    ''' separator InStrRev is 0 and the whole string comes back. WithoutExtension also strips from
    ''' the last dot.
    ''' </summary>
    Private Function GetFilename(ByRef File As String, Optional ByRef WithoutExtension As Boolean = False, Optional ByRef PathSeperator As String = "\") As String
        Dim lnge As Int16
        lnge = Len(File) - InStrRev(File, PathSeperator)
        GetFilename = Right(File, lnge)

        If WithoutExtension AndAlso InStr(1, GetFilename, ".") Then
            GetFilename = Left(GetFilename, InStrRev(GetFilename, ".") - 1)
        End If

    End Function

    ''' <summary>
    ''' Takes the value after the first colon of a vCard-style line, then applies quoted-printable
    ''' and UTF-8 decoding when the line names them; quoted-printable runs first because it yields
    ''' the encoded bytes UTF-8 decoding works on.
    ''' </summary>
    Private Function Decodeline(ByVal sIn As String) As String
        Decodeline = Mid(sIn, (InStr(1, sIn, ":") + 1))

        If InStr(1, sIn, "ENCODING=QUOTED-PRINTABLE") Then
            Decodeline = DecodeQP(Decodeline)
        End If

        If InStr(1, sIn, "CHARSET=UTF-8") Then
            Decodeline = DecodeUTF8(Decodeline)
        End If
    End Function
#End Region

End Class
