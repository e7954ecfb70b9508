Imports System.Text.RegularExpressions

Namespace stringfilter
    ''' <summary>
    ''' Wildcard filters: * and ? in a pattern, patterns joined by | (or ||) and &amp;&amp;, a pattern
    ''' starting with - is one the name must not fit.
    ''' </summary>
    Public Module stringfilter
        Private Function fitpattern(ByVal pattern As String, ByVal name As String, ByVal careCase As Boolean) As Boolean
            Dim r As String = "^" + Regex.Escape(pattern).Replace("\*", ".*").Replace("\?", ".") + "$"
            Dim options As RegexOptions = RegexOptions.Singleline
            If Not careCase Then
                options = options Or RegexOptions.IgnoreCase
            End If
            Return Regex.IsMatch(name, r, options)
        End Function

        ''' <summary>
        ''' 1 when name fits the filter (an empty filter fits every name), otherwise -1 for a filter
        ''' starting with -, 0 for the others.
        ''' </summary>
        Public Function fitfilter(ByVal filter As String, ByVal name As String, Optional ByVal careCase As Boolean = False) As Integer
            If String.IsNullOrEmpty(filter) Then
                Return 1
            End If
            If name Is Nothing Then
                name = ""
            End If
            For Each alternative As String In filter.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim fit As Boolean = True
                For Each term As String In alternative.Split(New String() {"&&"}, StringSplitOptions.RemoveEmptyEntries)
                    If term.StartsWith("-") Then
                        fit = Not fitpattern(term.Substring(1), name, careCase)
                    Else
                        fit = fitpattern(term, name, careCase)
                    End If
                    If Not fit Then
                        Exit For
                    End If
                Next
                If fit Then
                    Return 1
                End If
            Next
            If filter.StartsWith("-") Then
                Return -1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' True when name fits one of the filters, or there are none.
        ''' </summary>
        Public Function fitfilterList(ByVal filters As std.vector(Of String), ByVal name As String, Optional ByVal careCase As Boolean = False) As Boolean
            If filters Is Nothing OrElse filters.empty() Then
                Return True
            End If
            For i As Int64 = 0 To filters.size() - 1
                If fitfilter(filters(i), name, careCase) = 1 Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Module
End Namespace
