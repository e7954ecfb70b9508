' Converts full-width Latin letters to ASCII letters. Both alphabets are contiguous, so one fixed
' offset per case maps each letter to its ASCII match. Full-width 'Ｂ' sits one place after 'Ａ',
' and subtracting the offset gives 'B'. All other characters, full-width digits among them, are
' copied unchanged.
Namespace language.english.sbc
    Public Module sbc
        ''' <summary>
        ''' The distance from full-width 'Ａ' to ASCII 'A', computed once when the module starts.
        ''' </summary>
        Public ReadOnly sbcUpperA2dbcUpperA As Integer = Convert.ToInt32("Ａ"c) - Convert.ToInt32("A"c)
        Public ReadOnly sbcLowerA2dbcLowerA As Integer = Convert.ToInt32("ａ"c) - Convert.ToInt32("a"c)

        Public Function isupper(ByVal c As Char) As Boolean
            Return c <= "Ｚ"c And c >= "Ａ"c
        End Function

        Public Function islower(ByVal c As Char) As Boolean
            Return c <= "ｚ"c And c >= "ａ"c
        End Function

        Public Function isalpha(ByVal c As Char) As Boolean
            Return isupper(c) Or islower(c)
        End Function

        Public Sub sbc2dbc(ByRef str As String)
            ' Builds a new string and assigns it back to str at the end, so the caller sees the
            ' converted text.
            Dim ret As String = ""
            Dim len As Integer = strlen(str)
            For iter As Integer = 0 To len - 1
                If isupper(str(iter)) Then
                    ret = ret + Convert.ToChar(Convert.ToInt32(str(iter)) - sbcUpperA2dbcUpperA)
                ElseIf islower(str(iter)) Then
                    ret = ret + Convert.ToChar(Convert.ToInt32(str(iter)) - sbcLowerA2dbcLowerA)
                Else
                    ret = ret + str(iter)
                End If
            Next
            str = ret
        End Sub

    End Module
End Namespace
