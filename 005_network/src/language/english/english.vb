' Tests whether characters and strings are made only of the ASCII letters A to Z and a to z.
' isupperword, islowerword and isword pass a character test to strform. iswords splits the text at
' the characters isspace accepts and requires each non-empty piece to pass isword. A string that
' isemptystring accepts gives False.
Namespace language.english
    Public Module english
        Public Const vowel As String = "aeiou"
        Public Const consonant As String = "bcdfghjklmnpqrstvwxyz"

        Public Function isupper(ByVal c As Char) As Boolean
            ' And evaluates both comparisons, which changes nothing here because they have no side
            ' effects.
            Return c <= "Z" And c >= "A"
        End Function

        Public Function islower(ByVal c As Char) As Boolean
            Return c <= "z" And c >= "a"
        End Function

        Public Function isalpha(ByVal c As Char) As Boolean
            Return isupper(c) Or islower(c)
        End Function

        Public Function isupperword(ByRef str As String) As Boolean
            Return strform(str, AddressOf isupper)
        End Function

        Public Function islowerword(ByRef str As String) As Boolean
            Return strform(str, AddressOf islower)
        End Function

        Public Function isword(ByRef str As String) As Boolean
            Return strform(str, AddressOf isalpha)
        End Function

        Public Function iswords(ByRef str As String) As Boolean
            If Not isemptystring(str) Then
                Dim back As String
                Dim start As Integer = 0
                Dim iter As Integer
                For iter = 0 To str.Length - 1
                    If isspace(str(iter)) Then
                        ' Runs of several spaces produce empty pieces, which are skipped rather
                        ' than treated as failures.
                        If iter - start > 0 Then
                            back = str.Substring(start, iter - start)
                            If Not isword(back) Then
                                Exit For
                            End If
                        End If
                        start = iter + 1
                    End If
                Next
                ' Exit For leaves iter below the length, while a finished loop leaves it equal to
                ' the length, so this test tells a failed piece apart from a full pass.
                If iter < str.Length Then
                    Return False
                End If
                ' The text after the last space has no space after it, so it is checked here. For
                ' example "ab cd" checks "ab" in the loop and "cd" here.
                If str.Length - start > 0 Then
                    back = str.Substring(start, str.Length - start)
                    If Not isword(back) Then
                        Return False
                    End If
                End If
                Return True
            Else
                Return False
            End If
        End Function
    End Module
End Namespace
