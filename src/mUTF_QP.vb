''' <summary>
''' Decodes text in two ways. One reads the string's ANSI bytes again as UTF-8. The other is
''' quoted-printable decoding, which turns each =XX into one character.
''' </summary>
Module mUTF_QP

    Public Function DecodeUTF8(ByVal cnvUni As String)
        Return Text.Encoding.UTF8.GetString(Text.Encoding.Default.GetBytes(cnvUni))
    End Function

    Public Function DecodeQP(ByVal sData As String) As String
        On Error Resume Next
        Dim strTmp As String = ""
        While sData <> ""
            Select Case Left(sData, 1)
                Case "="
                    If Len(sData) > 2 Then
                        ' =41 becomes A; a soft line break (= CR LF) fails the hex conversion, so
                        ' only the removal below runs and the sequence is dropped.
                        strTmp &= Chr(CInt("&H" & Mid(sData, 2, 2)))
                        sData = Right(sData, Len(sData) - 3)
                    Else
                        sData = Right(sData, Len(sData) - 1)
                    End If
                Case Else
                    strTmp &= Left(sData, 1)
                    sData = Right(sData, Len(sData) - 1)
            End Select
        End While
        Return strTmp
    End Function

End Module
