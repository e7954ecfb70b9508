' Converts text into readings from a dictionary file, with a byte trie as the lookup. initial
' loads tab-separated key and reading pairs, keyed by the UTF-16 bytes of the key. any2pron
' repeatedly matches a prefix of the remaining text. It appends the stored reading for a match, or
' copies one character unchanged, until the text is used up. Without a loaded trie it returns an
' empty string.
Imports language.trieSolution

Namespace language.CJKShare
    Public Class easyIME
        Protected Friend trie As std.trie(Of Byte, String)

        Public Sub initial(ByVal dict As String)
            Dim sr As System.IO.StreamReader = Nothing
            Dim data As String = Nothing
            Dim details As std.vector(Of String) = Nothing
            trie = New std.trie(Of Byte, String)(charCount, AddressOf byteToIndex)
            sr = New System.IO.StreamReader(New System.IO.FileStream(dict, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
            While Not sr.EndOfStream
                data = sr.ReadLine
                strsepar(data, vbTab, details, False)
                ' Lines without exactly two tab-separated fields are ignored.
                If details.size = 2 Then
                    trie.insert(encoding.encoding.unicode().GetBytes(details(0)), details(1))
                End If
            End While
            closestream(sr)
        End Sub

        Public Overloads Function any2pron(ByVal s As String) As String
            Dim rtn As String = ""
            Dim t As std.trie(Of Byte, String).node = Nothing
            If trie IsNot Nothing Then
                While Not isemptystring(s)
                    t = trie.findfront(encoding.encoding.unicode().GetBytes(s), Nothing)
                    If t IsNot Nothing Then
                        rtn &= t.value
                        ' Node length counts UTF-16 bytes at two per character, so halving it
                        ' gives the number of characters consumed.
                        s = strmid(s, t.length >> 1, -1)
                    Else
                        rtn &= s(0)
                        s = strmid(s, 1, -1)
                    End If
                End While
            End If
            Return rtn
        End Function

        Public Sub New()
            trie = Nothing
        End Sub
        Public Sub New(ByVal dict As String)
            trie = Nothing
            initial(dict)
        End Sub

    End Class

End Namespace
