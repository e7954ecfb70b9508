' Supplies the CR LF line break in several forms, each built once and then cached: as a string, as
' UTF-16 and UTF-8 byte buffers, as a SQL expression and as an HTML tag.
Namespace newline

Public Module newline

    Private _unicode As bytes = Nothing
    Private _incode As String = Nothing
    Private _utf8 As bytes = Nothing
    Private _sql As String = Nothing
    Private _html As String = Nothing

    Public Function incode() As String

        If _incode Is Nothing Then
            _incode = ChrW(&HD) _
                      & ChrW(&HA)
        End If

        Return _incode
    End Function

    Public Function unicode() As bytes

        If _unicode Is Nothing Then
            ' Encoded from incode, so this buffer holds 4 bytes, 0D 00 0A 00, while the UTF-8
            ' buffer holds 2 bytes, 0D 0A.
            _unicode = New bytes(encoding.encoding.unicode.GetBytes(incode()))
        End If

        Return _unicode
    End Function

    Public Function utf8() As bytes

        If _utf8 Is Nothing Then
            _utf8 = New bytes(encoding.encoding.utf8.GetBytes(incode()))
        End If

        Return _utf8
    End Function

    Public Function sql() As String

        If _sql Is Nothing Then
            _sql = "char(13)+char(10)"
        End If

        Return _sql
    End Function

    Public Function html() As String

        If _html Is Nothing Then
            _html = "<br>"
        End If

        Return _html
    End Function
End Module


End Namespace
