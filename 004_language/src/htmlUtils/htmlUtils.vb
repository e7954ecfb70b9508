' Removes markup from HTML text by deleting every span between a start marker and an end marker
' through kickBetween. kickAll removes comments, style blocks and script blocks before the
' remaining tags. This order makes the contents of those blocks disappear as well; removing tags
' first would strip only their tags. Script and style markers are matched only in all-upper or
' all-lower case, so mixed-case forms are not removed.
Namespace htmlUtils
    Partial Public Module htmlUtils
        ''' <summary>
        ''' Captures each double-quoted href value lazily, so a match ends at the first closing
        ''' quote.
        ''' </summary>
        Public Const linkRegex As String = "href=" + """" + "(?<url>.*?)" + """"

        Public Const scriptStart As String = "<SCRIPT"
        Public Const scriptEnd As String = "</SCRIPT>"

        Public Const styleStart As String = "<style"
        Public Const styleEnd As String = "</style>"

        Public Const remarkStart As String = "/*"
        Public Const remarkEnd As String = "*/"

        Public Const positionMark As String = "#"
        Public Const pathSeperator As String = "/"
        Public ReadOnly positionMarkLen As Integer = strlen(positionMark)
        Public ReadOnly pathSeperatorLen As Integer = strlen(pathSeperator)

        Public Sub kickRemark(ByRef content As System.String)
            kickBetween(content, remarkStart, remarkEnd)
        End Sub

        Public Sub kickScript(ByRef content As String)
            kickBetween(content, scriptStart.ToUpper, scriptEnd.ToUpper)
            kickBetween(content, scriptStart.ToLower, scriptEnd.ToLower)
        End Sub

        Public Sub kickStyle(ByRef content As String)
            kickBetween(content, styleStart.ToUpper, styleEnd.ToUpper)
            kickBetween(content, styleStart.ToLower, styleEnd.ToLower)
        End Sub

        Public Sub kickTags(ByRef content As String)
            kickBetween(content, "<", ">")
        End Sub

        Public Sub kickAll(ByRef content As String)
            kickRemark(content)
            kickStyle(content)
            kickScript(content)
            kickTags(content)
        End Sub

        Public Function unescape(ByRef s As String) As String
            ' Returns the result of escapeBack rather than changing s.
            Return escapeBack(s)
        End Function

    End Module
End Namespace
