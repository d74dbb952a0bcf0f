''' <summary>
''' The jobs that read the manager's profile files, called as the gadget calls them.
''' </summary>
Public Class DataJobsTests

    <Fact>
    Public Sub ContactsListsEveryNumberSortedWithItsType()
        ' The expected list is sorted by name, gives each number its own item with spaces dropped,
        ' decodes the quoted-printable UTF-8 name, and adds ;M for CELL or ;H for HOME only on the
        ' entry with two numbers.
        File.WriteAllText(Path.Combine(NewProfile("Phone"), "Phonebook.dat"), Phonebook)
        Assert.Equal(PhonebookList, New Connector().Contacts)
        ' With no LastUser in general.ini no user folder is chosen, and Contacts is expected to
        ' give "".
        NewProfile("")
        Assert.Equal("", New Connector().Contacts)
    End Sub

    <Fact>
    Public Sub ContactsOpensCryptedFileWithTheUsersKey()
        Dim UserFolder As String = NewProfile("Phone [4711]")
        ' The key is the digits in the user's brackets: "Phone [4711]" gives "4711".
        WriteCrypted(Path.Combine(UserFolder, "Phonebook.dat"), Phonebook, "4711")
        Assert.Equal(PhonebookList, New Connector().Contacts)
        File.WriteAllBytes(Path.Combine(UserFolder, "Phonebook.dat"), Encoding.Default.GetBytes("crypted_v2" & Chr(255) & "damaged"))
        ' CLEARPB drops the cached list, so the next Contacts reads the damaged file again, and
        ' its failed decryption must give "".
        Call New Connector().ParseMessage("CLEARPB")
        Assert.Equal("", New Connector().Contacts)
    End Sub

    <Fact>
    Public Sub SimContactsGivesNameNumberAndType()
        File.WriteAllText(Path.Combine(NewProfile("Phone"), "SimPhonebook.dat"), """0301234"",""Bob""" & vbCrLf & """0171123"",""Anna/M""")
        ' Each line is "number","name", and a "/M" after the name becomes ;M; the result is sorted
        ' by name.
        Assert.Equal("Anna [0171123];M|Bob [0301234]", New Connector().SimContacts)
    End Sub

    <Fact>
    Public Sub CanHoldCallIsFalseOnlyForAndroid()
        NewProfile("Phone", "IsAndroid=1")
        Assert.False(New Connector().CanHoldCall)
        NewProfile("Phone", "IsAndroid=0")
        Assert.True(New Connector().CanHoldCall)
    End Sub

    <Fact>
    Public Sub LngReadsTheLanguageFileBesideTheExecutable()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(Folder, "languages"))
        File.WriteAllText(Path.Combine(Folder, "languages", "Deutsch.lng"), "[Main]" & vbCrLf & "Call=&Anrufen" & vbCrLf)
        Dim Settings As New clsRegistry
        Settings.SetStringValue(RegKey, "PathToExe", Folder & "\phone.exe")
        Settings.SetStringValue(RegKey, "Language", "Deutsch.lng")
        ' Lng takes key, default and section; the ampersand before the access letter is removed,
        ' and a missing key gives the default.
        Assert.Equal("Anrufen", New Connector().Lng("Call", "Call", "Main"))
        Assert.Equal("Missing", New Connector().Lng("Nothing", "Missing", "Main"))
    End Sub

    <Fact>
    Public Sub VersionIsMajorMinorRevision()
        Dim V As Version = GetType(Connector).Assembly.GetName().Version
        Assert.Equal(V.Major & "." & V.Minor & "." & V.Revision, New Connector().Version)
    End Sub

End Class
