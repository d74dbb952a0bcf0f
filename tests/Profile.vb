<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes a phone manager profile into a new temporary folder and points the registry's Database
''' value at it, as the manager leaves them for the connector.
''' </summary>
Module Profile

    Public Const RegKey As String = "Software\MyPhoneExplorer"

    ''' <summary>
    ''' Makes general.ini naming User (none when User is "") and User's settings.dat with the given
    ''' [Main] lines, empties the connector's cached lists and returns the user's folder.
    ''' </summary>
    Public Function NewProfile(ByVal User As String, Optional ByVal Settings As String = "") As String
        Dim Database As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim Folder As String = Path.Combine(Database, RegKey.Substring(RegKey.LastIndexOf("\") + 1))
        Directory.CreateDirectory(Path.Combine(Folder, User))
        File.WriteAllText(Path.Combine(Folder, "general.ini"), "[Main]" & vbCrLf & If(User = "", "", "LastUser=" & User))
        File.WriteAllText(Path.Combine(Folder, User, "settings.dat"), "[Main]" & vbCrLf & Settings)
        Call New clsRegistry().SetStringValue(RegKey, "Database", Database)
        Call New Connector().ParseMessage("CLEARPB")
        Return Path.Combine(Folder, User)
    End Function

    ''' <summary>
    ''' Writes Text as a crypted_v2 file: the header, then AES-256-CBC under the SHA-256 and MD5 of
    ''' the key's bytes.
    ''' </summary>
    Public Sub WriteCrypted(ByVal File As String, ByVal Text As String, ByVal Key As String)
        Dim KeyBytes() As Byte = Encoding.Default.GetBytes(Key)
        Dim Engine As Aes = Aes.Create()
        Engine.Key = SHA256.Create().ComputeHash(KeyBytes)
        Engine.IV = MD5.Create().ComputeHash(KeyBytes)
        Dim Plain() As Byte = Encoding.Default.GetBytes(Text)
        IO.File.WriteAllBytes(File, Encoding.Default.GetBytes("crypted_v2" & Chr(255)).Concat(Engine.CreateEncryptor().TransformFinalBlock(Plain, 0, Plain.Length)).ToArray())
    End Sub

    Public Const Phonebook As String = "BEGIN:VCARD" & vbCrLf &
        "N;CHARSET=UTF-8;ENCODING=QUOTED-PRINTABLE:M=C3=BCller;Hans" & vbCrLf &
        "TEL;CELL:0171 123" & vbCrLf &
        "END:VCARD" & vbCrLf &
        "BEGIN:VCARD" & vbCrLf &
        "N:Apfel;Anna" & vbCrLf &
        "TEL;CELL:0172" & vbCrLf &
        "TEL;HOME:030 99" & vbCrLf &
        "END:VCARD" & vbCrLf

    Public Const PhonebookList As String = "Anna Apfel [0172];M|Anna Apfel [03099];H|Hans Müller [0171123]"

    ''' <summary>
    ''' Turns Text into the connector's own profile format: each character xor the profile key, as
    ''' two hex digits.
    ''' </summary>
    Public Function ProfileData(ByVal Text As String) As String
        Const Key As String = "YOUR_PROFILE_KEY"
        ProfileData = ""
        For I As Integer = 0 To Text.Length - 1
            ProfileData &= Hex(Asc(Text(I)) Xor Asc(Key(I Mod Key.Length))).PadLeft(2, "0"c)
        Next
    End Function

End Module
