' Converts between control characters and backslash escapes. transformRightSlashBack escapes tab,
' CR, LF, backslash, vertical tab, form feed and backspace as two-character sequences.
' transformRightSlash decodes those sequences, along with \x plus one or two hex digits and a
' backslash plus one to three decimal digits. escape and convertString run the escaping direction,
' while escapeBack, unescape and convertStringBack run the decoding direction. The
' String-returning overloads give Nothing for Nothing input, and the Boolean ones return False and
' leave dst as it was.
Imports language.english

Public Module _escape

    Public Sub transformRightSlash(ByRef s As String)
        Dim iter As Integer = 0
        ' Stops one character before the end, so a trailing lone backslash is left as it is. After
        ' each replacement iter moves past the new character, so "\\\\t" decodes to "\t" and is
        ' not decoded a second time.
        While iter < strlen(s) - 1
            If s.Chars(iter) = "\"c Then
                Dim ch As Char
                Dim len As Integer = 1
                ' Lowercasing makes "\T", "\N" and "\X" equal to their lowercase forms.
                Select Case Char.ToLower(s.Chars(iter + 1))
                    Case "t"c
                        ch = ControlChars.Tab
                    Case "r"c
                        ch = ControlChars.Cr
                    Case "n"c
                        ch = ControlChars.Lf
                    Case "\"c
                        ch = "\"c
                    Case "b"c
                        ch = ControlChars.Back
                    Case "f"c
                        ch = ControlChars.FormFeed
                    Case "v"c
                        ch = ControlChars.VerticalTab
                    Case "x"c
                        ' Takes up to two hex digits. For example "\x41" replaces four characters
                        ' with Chr(&H41); StrConv narrows any full-width digits before they are
                        ' parsed.
                        If (iter + 2) < s.Length AndAlso ishexdigit(s.Chars(iter + 2)) Then
                            If (iter + 3) < s.Length AndAlso ishexdigit(s.Chars(iter + 3)) Then
                                ch = Chr(Convert.ToInt32(StrConv(strmid(s, iter + 2, 2), VbStrConv.Narrow, localeID.zh_cn), 16))
                                len += 2
                            Else
                                ch = Chr(Convert.ToInt32(StrConv(strmid(s, iter + 2, 1), VbStrConv.Narrow, localeID.zh_cn), 16))
                                len += 1
                            End If
                        Else
                            ' A "\x" with no hex digit after it becomes a NUL character, replacing
                            ' only those two characters.
                            ch = ControlChars.NullChar
                        End If
                    Case Else
                        ' Takes up to three decimal digits, so "\65" becomes Chr(65) and len 2
                        ' covers the backslash and both digits.
                        If isdigit(s.Chars(iter + 1)) Then
                            If (iter + 2) < s.Length AndAlso isdigit(s.Chars(iter + 2)) Then
                                If (iter + 3) < s.Length AndAlso isdigit(s.Chars(iter + 3)) Then
                                    ch = Chr(Convert.ToInt32(StrConv(strmid(s, iter + 1, 3), VbStrConv.Narrow, localeID.zh_cn)))
                                    len += 2
                                Else
                                    ch = Chr(Convert.ToInt32(StrConv(strmid(s, iter + 1, 2), VbStrConv.Narrow, localeID.zh_cn)))
                                    len += 1
                                End If
                            Else
                                ch = Chr(Convert.ToInt32(StrConv(strmid(s, iter + 1, 1), VbStrConv.Narrow, localeID.zh_cn)))
                            End If
                        Else
                            ' An unknown escape such as "\q" gets len 0 and is left unchanged.
                            len = 0
                        End If
                End Select
                If len > 0 Then
                    ' For example, with s = "a\tb" and iter = 1: "a" + Tab + the rest from index
                    ' 3, "b", gives "a<Tab>b".
                    s = strleft(s, iter) + ch + strmid(s, iter + 1 + len, -1)
                End If
            End If
            iter += 1
        End While
    End Sub

    Public Sub transformBackSlash(ByRef s As String)
        transformRightSlash(s)
    End Sub

    Public Sub transformRightSlashBack(ByRef s As String)
        Dim iter As Integer = 0
        ' The bound is read again on every pass because each replacement makes s longer.
        While iter < strlen(s)
            Dim special As String
            Dim handle As Boolean = True
            special = "\"
            Select Case s(iter)
                Case ControlChars.Tab
                    special = special + "t"
                Case ControlChars.Cr
                    special = special + "r"
                Case ControlChars.Lf
                    special = special + "n"
                Case "\"c
                    special = special + "\"
                Case ControlChars.VerticalTab
                    special = special + "v"
                Case ControlChars.FormFeed
                    special = special + "f"
                Case ControlChars.Back
                    special = special + "b"
                Case Else
                    handle = False
            End Select
            If handle Then
                ' Only the seven characters listed here are escaped; other control characters such
                ' as NUL pass through, so \x and decimal escapes are never produced.
                s = strleft(s, iter) + special + strmid(s, iter + 1, -1)
                ' Skips over the inserted sequence so its new backslash is not escaped again; a
                ' "\" becomes "\\\\" and iter moves on by two.
                iter += strlen(special) - 1
            End If
            iter += 1
        End While
    End Sub

    Public Sub transformBackSlashBack(ByRef s As String)
        transformRightSlashBack(s)
    End Sub

    ''' <summary>
    ''' Escaping direction: a Tab in src becomes the two characters "\t" in dst.
    ''' </summary>
    Public Function convertString(ByVal src As String, ByRef dst As String) As Boolean
        If src Is Nothing Then
            Return False
        End If
        copy(dst, src)
        transformRightSlashBack(dst)
        Return True
    End Function

    ''' <summary>
    ''' Decoding direction, the reverse of convertString for the seven escaped characters.
    ''' </summary>
    Public Function convertStringBack(ByVal src As String, ByRef dst As String) As Boolean
        If src Is Nothing Then
            Return False
        End If
        copy(dst, src)
        transformRightSlash(dst)
        Return True
    End Function

    Public Function escape(ByVal src As String, ByRef dst As String) As Boolean
        Return convertString(src, dst)
    End Function

    Public Function escapeBack(ByVal src As String, ByRef dst As String) As Boolean
        Return convertStringBack(src, dst)
    End Function

    Public Function unescape(ByVal src As String, ByRef dst As String) As Boolean
        Return convertStringBack(src, dst)
    End Function

    Public Function escape(ByVal src As String) As String
        Dim ret As String = Nothing
        If escape(src, ret) Then
            Return ret
        End If
        Return Nothing
    End Function

    Public Function escapeBack(ByVal src As String) As String
        Dim ret As String = Nothing
        If escapeBack(src, ret) Then
            Return ret
        End If
        Return Nothing
    End Function

    Public Function unescape(ByVal src As String) As String
        Return escapeBack(src)
    End Function
End Module
