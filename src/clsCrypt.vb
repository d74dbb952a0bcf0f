''' <summary>
''' Opens the crypted_v2 data files: AES-256-CBC with PKCS7 padding, whose key is the SHA-256 and
''' whose IV is the MD5 of the key string's bytes.
''' </summary>
Public Class clsCrypt

    Private Engine As Aes = Aes.Create()

    ''' <summary>
    ''' Replaces Data with the plain bytes. A wrong key or damaged data returns False and leaves
    ''' Data as it was.
    ''' </summary>
    Public Function Decrypt(ByRef Data() As Byte, ByVal Key As String) As Boolean
        Dim KeyBytes() As Byte = StringToByteArray(Key)
        Engine.Key = SHA256.Create().ComputeHash(KeyBytes)
        Engine.IV = MD5.Create().ComputeHash(KeyBytes)
        Try
            Data = Engine.CreateDecryptor().TransformFinalBlock(Data, 0, Data.Length)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Unload()
        Engine.Dispose()
    End Sub

End Class
