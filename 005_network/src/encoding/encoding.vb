' Hands out System.Text.Encoding objects, each created on first request and then cached in its own
' field. gb2312 is looked up by the name in encoding.name and throws if the platform has no
' encoding by that name. The others come from built-in properties or constructors.
Imports System.Text


Namespace encoding

Public Module encoding

    Private _unicode As System.Text.Encoding = Nothing
    Private _utf8 As System.Text.Encoding = Nothing
    Private _utf8bom As System.Text.Encoding = Nothing
    Private _utf7 As System.Text.Encoding = Nothing
    Private _beunicode As System.Text.Encoding = Nothing
    Private _ascii As System.Text.Encoding = Nothing
    Private _gb2312 As System.Text.Encoding = Nothing
    Private _utf32 As System.Text.Encoding = Nothing

    Public Function gb2312() As System.Text.Encoding

        If _gb2312 Is Nothing Then
            _gb2312 = System.Text.Encoding.GetEncoding(Global.encoding.name.gb2312)
        End If

        Return _gb2312
    End Function

    Public Function utf32() As System.Text.Encoding

        If _utf32 Is Nothing Then
            _utf32 = System.Text.Encoding.UTF32
        End If

        Return _utf32
    End Function

    Public Function ascii() As System.Text.Encoding

        If _ascii Is Nothing Then
            _ascii = System.Text.Encoding.ASCII
        End If

        Return _ascii
    End Function

    Public Function unicode() As System.Text.Encoding

        If _unicode Is Nothing Then
            ' This is UTF-16 little-endian; beunicode below gives the big-endian form.
            _unicode = System.Text.Encoding.Unicode
        End If

        Return _unicode
    End Function

    Public Function beunicode() As System.Text.Encoding

        If _beunicode Is Nothing Then
            _beunicode = System.Text.Encoding.BigEndianUnicode
        End If

        Return _beunicode
    End Function

    Public Function utf8() As System.Text.Encoding

        If _utf8 Is Nothing Then
            ' False leaves the byte order mark out of GetPreamble; utf8bom passes True to include
            ' it.
            _utf8 = New UTF8Encoding(False)
        End If

        Return _utf8
    End Function

    Public Function utf8bom() As System.Text.Encoding

        If _utf8bom Is Nothing Then
            _utf8bom = New UTF8Encoding(True)
        End If

        Return _utf8bom
    End Function

    Public Function utf7() As System.Text.Encoding

        If _utf7 Is Nothing Then
            _utf7 = System.Text.Encoding.UTF7
        End If

        Return _utf7
    End Function
End Module


End Namespace
