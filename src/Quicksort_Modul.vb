''' <summary>
''' Sorts a range of a string array in place with recursive quicksort, ascending or descending. The
''' pivot starts at the left end and is swapped back and forth as the two pointers close in. The
''' pivot's final slot splits the range into the two parts that are sorted recursively.
''' </summary>
Module Quicksort_Modul

    Public Sub QuickSort(ByRef vArray() As String, Optional ByRef StartIdx As Integer = 0, Optional ByRef EndIdx As Integer = 0, Optional ByRef Ascending As Boolean = True)
        Dim pivot

        If IsArray(vArray) = False Then Exit Sub

        ' Zero means "use the array bound", so an explicit start of 0 behaves like the default;
        ' since the parameters are ByRef, these assignments also change the caller's variables.
        If StartIdx = 0 Then StartIdx = LBound(vArray)
        If EndIdx = 0 Then EndIdx = UBound(vArray)
        If StartIdx >= EndIdx And StartIdx = 1 Then Exit Sub
        ' A one-element array (bounds 0 to 0) leaves here, since there is nothing to sort.
        If StartIdx = 0 And EndIdx <= 0 Then Exit Sub

        Dim pvtIdx As Integer
        pvtIdx = StartIdx

        Dim Left As Integer
        Left = StartIdx
        Dim Right As Integer
        Right = EndIdx
        If Ascending = True Then
            Do
                If vArray(Left) >= vArray(Right) Then
                    pivot = vArray(Left)
                    vArray(Left) = vArray(Right)
                    vArray(Right) = pivot
                    ' Moves the pivot index to the other end after the swap; with Left 2, Right 7
                    ' and the pivot at 2, it becomes 7.
                    pvtIdx = Left + Right - pvtIdx
                End If
                ' The pointer not holding the pivot steps toward it, and the loop ends when both
                ' meet at the pivot's final position.
                If pvtIdx = Left Then
                    Right = Right - 1
                Else
                    Left = Left + 1
                End If
            Loop While Left <> Right
        Else
            Do
                If vArray(Left) < vArray(Right) Then
                    pivot = vArray(Left)
                    vArray(Left) = vArray(Right)
                    vArray(Right) = pivot
                    pvtIdx = Left + Right - pvtIdx
                End If
                If pvtIdx = Left Then
                    Right = Right - 1
                Else
                    Left = Left + 1
                End If
            Loop While Left <> Right
        End If

        ' Each side is sorted again only if it still holds at least two elements.
        If StartIdx < Left - 1 Then Call QuickSort(vArray, StartIdx, Left - 1, Ascending)
        If EndIdx > Right + 1 Then Call QuickSort(vArray, Right + 1, EndIdx, Ascending)
    End Sub

End Module
