''' <summary>
''' Removes every character that invalidPathChar rejects from the string in place; the index steps
''' back after each removal so the character shifted into that slot is checked too.
''' </summary>
Public Module filename_fix
    Public Function suitInFileName(ByVal c As Char) As Boolean
        Return Not invalidPathChar(c)
    End Function

    Public Sub fixFileName(ByRef str As String)
        Dim iter As Integer = 0
        While iter < str.Length()
            If Not suitInFileName(str(iter)) Then
                str = str.Remove(iter, 1)
                iter -= 1
            End If
            iter += 1
        End While
    End Sub
End Module
