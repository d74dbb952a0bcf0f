''' <summary>
''' Reads and writes text files through the Visual Basic file-number functions, either as one whole
''' string or line by line with 1-based line positions. Each public routine takes its own file
''' number from FreeFile and closes it before returning. Replacing a line rewrites the whole file
''' through a temporary file named by the Windows API, with the temp directory looked up once and
''' kept in a module field.
''' </summary>
Module Textzeilen_lesen

    ''' <summary>
    ''' Cached temp directory, empty until the first temp-file request fills it.
    ''' </summary>
    Private winTempPath As String

    Private Declare Function GetTempFileName Lib "kernel32" Alias "GetTempFileNameA" (ByVal lpszPath As String, ByVal lpPrefixString As String, ByVal wUnique As Integer, ByVal lpTempFileName As String) As Integer
    Private Declare Function GetTempPath Lib "kernel32.dll" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer

    ' gibt Temp.Dateinamen zurück
    Private Function txt_TempFilename() As String
        Dim sFilename As String
        Dim r As Integer

        If winTempPath = "" Then
            winTempPath = Space(256)
            ' GetTempPath returns the length of the path it wrote, used to cut off the unused
            ' padding.
            r = GetTempPath(Len(winTempPath), winTempPath)
            winTempPath = Left(winTempPath, r)
        End If

        sFilename = Space(256)
        ' With a unique value of 0 the API creates an empty file with the "txt" prefix and writes
        ' its null-terminated name into the buffer.
        GetTempFileName(winTempPath, "txt", 0, sFilename)
        sFilename = Left(sFilename, InStr(sFilename, vbNullChar) - 1)

        txt_TempFilename = sFilename
    End Function


    ' ladet Datei in String
    Public Function txt_ReadAll(ByVal sFilename As String) As String
        ' Any error jumps to the end, so the function returns Nothing.
        On Error GoTo EXIT_CATCH
        Dim f As Short
        Dim sLines As String = ""

        If Dir(sFilename) <> "" Then
            f = FreeFile()
            FileOpen(f, sFilename, OpenMode.Binary)
            ' A buffer as long as the file lets FileGet copy the whole content in one read, line
            ' breaks included.
            sLines = Space(LOF(f)) ' load file in buffer
            FileGet(f, sLines)
            FileClose(f)
        End If

        Return sLines
EXIT_CATCH:
    End Function

    ' überschreibt Datei mit String
    Public Function txt_WriteAll(ByVal sFilename As String, ByVal sLines As String) As Boolean
        ' On error the function ends without Return True, so the result is False.
        On Error GoTo EXIT_CATCH
        Dim f As Short = FreeFile()
        FileOpen(f, sFilename, OpenMode.Output)
        Print(f, sLines)
        FileClose(f)
        Return True
EXIT_CATCH:
    End Function

    ' hängt einen String ans Ende der Datei
    Public Sub txt_AppendLine(ByVal sFilename As String, ByVal sLine As String)
        Dim f As Short
        f = FreeFile()
        FileOpen(f, sFilename, OpenMode.Append)
        PrintLine(f, sLine)
        FileClose(f)
    End Sub

    ' liest Zeile aus Datei
    Public Function txt_ReadLine(ByVal sFilename As String, ByVal LineToRead As Integer) As String
        Dim f As Short
        Dim sLine As String = ""
        Dim lpos As Integer = 0

        If Dir(sFilename) <> "" Then
            f = FreeFile()
            FileOpen(f, sFilename, OpenMode.Input)
            ' Lines count from 1; for LineToRead 3 the loop reads three lines and keeps the last.
            While Not EOF(f) And lpos < LineToRead
                lpos += 1
                sLine = LineInput(f)
            End While
            FileClose(f)
        End If

        If lpos < LineToRead Then sLine = ""
        Return sLine
    End Function

    ' trägt Zeile an bestimmter Pos. ein
    Public Sub txt_WriteLine(ByVal sFilename As String, ByVal LinePos As Integer, ByVal sLine As String)
        Dim tempF As String
        Dim fin As Short
        Dim fout As Short
        Dim row As Integer
        Dim sLineRead As String
        Dim i As Integer

        If Dir(sFilename) = "" Then
            ' wenn Datei nicht existiert

            fout = FreeFile()
            FileOpen(fout, sFilename, OpenMode.Output)
            For i = 1 To LinePos - 1
                ' leere Zeilen schreiben
                PrintLine(fout, "")
            Next
            PrintLine(fout, sLine)
            FileClose(fout)

        Else

            tempF = txt_TempFilename()
            fin = FreeFile()
            FileOpen(fin, sFilename, OpenMode.Input)
            fout = FreeFile()
            FileOpen(fout, tempF, OpenMode.Output)

            row = 0
            While Not EOF(fin)
                row = row + 1
                sLineRead = LineInput(fin)
                If row = LinePos Then
                    sLineRead = sLine
                End If
                PrintLine(fout, sLineRead)
            End While
            If row < LinePos Then
                For i = row + 1 To LinePos - 1
                    ' leere Zeilen schreiben
                    PrintLine(fout, "")
                Next
                PrintLine(fout, sLine)
            End If

            FileClose(fin)
            FileClose(fout)
            ' The original is deleted and replaced by a copy of the temp file, which is then
            ' deleted too.
            Kill(sFilename)
            FileCopy(tempF, sFilename)
            Kill(tempF)

        End If
    End Sub

End Module
