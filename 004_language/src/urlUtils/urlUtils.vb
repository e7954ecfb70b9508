' Splits URLs into their parts and rebuilds them. splitUrl peels the string from the left in a
' fixed order: protocol, user and password, server, port, paths, arguments, position, then any
' leftover. Each stage cuts off its part and passes the rest to the next. splitDomains and
' urlnormalize both call splitUrl and work on its outputs. parentpath and rootpath trim by plain
' string search on "/", with rootpath calling parentpath until the result stops changing. A
' configMonitor attached through initial re-runs initial on ConfigChanged, and the console tests
' read URLs line by line until input ends.
Namespace urlUtils
Public Module urlUtils
    ''' <summary>
    ''' These lengths mark how far into a url parentpath ignores "/", so a slash inside either
    ''' header is never taken as a path break.
    ''' </summary>
    Public ReadOnly httpAddressHeaderLen As Integer = CInt(strlen(httpAddressHeader))
    Public ReadOnly httpsAddressHeaderLen As Integer = CInt(strlen(httpsAddressHeader))
    ''' <summary>
    ''' Characters that count as url separators for isUrlSeperator; splitUrl rejects a protocol
    ''' candidate containing any of them.
    ''' </summary>
    Public Const allseperator As String = ":./@?&"
    Public Const parentPathMark As String = ".."
    Public ReadOnly parentPathMarkLen As Integer = CInt(strlen(parentPathMark))
    Public Const thislevelPathMark As String = "."
    Public ReadOnly thislevelPathMarkLen As Integer = CInt(strlen(thislevelPathMark))

#Region "private properties"
    ''' <summary>
    ''' Set through initial(inputConfig); WithEvents lets config_ConfigChanged run whenever it
    ''' raises ConfigChanged.
    ''' </summary>
    Friend WithEvents config As configMonitor = Nothing

    ''' <summary>
    ''' Only asserts that config was attached first and always reports True; nothing is read from
    ''' config here.
    ''' </summary>
    Friend Function initial() As Boolean
        _debug.assert(Not config Is Nothing, "config is nothing before initial.")

        Return True
    End Function

    Private Sub config_ConfigChanged() Handles config.ConfigChanged
        initial()
    End Sub
#End Region

#Region "public properties"
    Public Function initial(ByRef inputConfig As configMonitor) As Boolean
        config = inputConfig

        Return initial()
    End Function
#End Region


#Region "public methods"
    Public Function isUrlSeperator(ByVal c As Char) As Boolean
        Return allseperator.IndexOf(c) <> -1
    End Function

    Public Function splitUrl(ByVal url As String, _
                             ByRef protocol As String, _
                             ByRef user As String, _
                             ByRef password As String, _
                             ByRef server As String, _
                             ByRef port As String, _
                             ByRef paths As std.vector(Of String), _
                             ByRef arguments As std.vector(Of String), _
                             ByRef position As String, _
                             ByRef unknown As String) As Boolean
        Dim i As Integer
        Dim l As String
        Dim r As String

        If paths Is Nothing Then
            paths = New std.vector(Of String)
        Else
            paths.clear()
        End If
        If arguments Is Nothing Then
            arguments = New std.vector(Of String)
        Else
            arguments.clear()
        End If

        If Not isemptystring(url) Then
            '-----------------------------------------------------
            'protocol
            i = url.IndexOf(":"c)
            If Not i = -1 Then
                protocol = strleft(url, i)
                If strcont(protocol, AddressOf isUrlSeperator) Then
                    protocol = Nothing
                Else
                    i += 1
                    While i < strlen(url) AndAlso url.Chars(i) = "/"c
                        i += 1
                    End While
                    url = strmid(url, i, -1)
                End If
            End If

            If Not isemptystring(url) Then
                '-----------------------------------------------------
                'user:password
                i = url.IndexOf("@"c)
                Dim pathStart As Integer = url.IndexOfAny("/?#".ToCharArray())
                ' Everything before the first "@" is user info, and a ":" inside it splits user
                ' from password. For example, "u:p@host" gives user "u" and password "p". An "@"
                ' after the first "/", "?" or "#" belongs to the path, query or fragment.
                If Not i = -1 AndAlso (pathStart = -1 OrElse i < pathStart) Then
                    user = strleft(url, i)
                    url = strmid(url, i + 1, -1)

                    ' Only the first ":" splits, so "u:p:q" gives user "u" and password "p:q";
                    ' without a ":" the password output is left as it was.
                    i = user.IndexOf(":"c)
                    If Not i = -1 Then
                        password = strmid(user, i + 1, -1)
                        user = strleft(user, i)
                    End If
                End If
            End If

            If Not isemptystring(url) Then
                '-----------------------------------------------------
                '得到server, server以"/"，"?"，"#" 分割, at whichever comes first
                i = url.IndexOfAny("/?#".ToCharArray())
                If i = -1 Then
                    server = url
                    url = Nothing
                Else
                    server = strleft(url, i)
                    url = strmid(url, i, -1)
                End If
            End If

            '-----------------------------------------------------
            'port
            If Not isemptystring(server) Then
                ' Port stays text and is not checked to be numeric; "a.com:8080" gives server
                ' "a.com" and port "8080".
                i = server.IndexOf(":"c)
                If Not i = -1 Then
                    port = strmid(server, i + 1, -1)
                    server = strleft(server, i)
                End If
            End If

            '-----------------------------------------------------
            '获得paths
            If Not isemptystring(url) AndAlso url.Chars(0) = "/"c Then
                ' The leading "/" is dropped and the path ends at the first "?" or "#". For
                ' example, "/a/b?x=1" hands "a/b" to be split and leaves "?x=1".
                i = url.IndexOfAny("?#".ToCharArray())
                l = Nothing
                If i = -1 Then
                    l = strmid(url, 1, -1)
                    url = Nothing
                Else
                    ' i is the index of the "?" or "#", so the i - 1 characters starting after the
                    ' "/" are the path text.
                    l = strmid(url, 1, i - 1)
                    url = strmid(url, i, -1)
                End If
                ' A bare "/" yields empty text here and leaves paths empty.
                If Not isemptystring(l) Then strsepar(l, "/", paths, True)
            End If

            '-----------------------------------------------------
            '获得arguments
            If Not isemptystring(url) AndAlso url.Chars(0) = "?"c Then
                ' Arguments end at a "#", which is kept for the position stage: "?a=1&b=2#top"
                ' gives a=1 and b=2 as separate arguments and leaves "#top".
                i = url.IndexOf("#"c)
                r = Nothing
                If i = -1 Then
                    r = strmid(url, 1, -1)
                    url = Nothing
                Else
                    r = strmid(url, 1, i - 1)
                    url = strmid(url, i, -1)
                End If
                If Not isemptystring(r) Then strsepar(r, "&", arguments, True)
            End If

            '-----------------------------------------------------
            'position
            If Not isemptystring(url) AndAlso url.Chars(0) = "#"c Then
                ' Everything after the "#" is the position, including any further "?" or "#".
                copy(position, strmid(url, 1, -1))
                url = Nothing
            End If

            '-----------------------------------------------------
            'unknow
            If Not isemptystring(url) Then
                ' Whatever no earlier stage consumed ends up in unknown.
                Call copy(unknown, url)
            End If

            Return True
        Else
            Return False
        End If
    End Function

    Public Function splitDomains(ByVal url As String, _
                           ByRef results As std.vector(Of String)) As Boolean
        Dim server As String = Nothing
        Dim protocol As String = Nothing
        Dim user As String = Nothing
        Dim password As String = Nothing
        Dim port As String = Nothing
        Dim paths As std.vector(Of String) = Nothing
        Dim arguments As std.vector(Of String) = Nothing
        Dim position As String = Nothing
        Dim unknown As String = Nothing

        If splitUrl(url, protocol, user, password, server, port, paths, arguments, position, unknown) Then
            strsepar(server, ".", results, False)

            Return True
        Else
            raiseError("cannot splitUrl, url " + url, errorHandle.errorType.warning, ChrW(0), False, 0)

            Return False
        End If
    End Function

    Public Function parentpath(ByVal url As String) As String
        ' Static makes this length computed once and reused by later calls.
        Static slashLen As Integer = CInt(strlen("/"))

        If strsame(strright(url, slashLen), "/", slashLen, True) Then
            url = strleft(url, strlen(url) - slashLen)
        End If

        Dim i As Integer
        i = url.LastIndexOf("/"c)
        If i = -1 OrElse i < httpAddressHeaderLen OrElse i < httpsAddressHeaderLen Then
            Return url & "/"
        Else
            Return strleft(url, i + 1)
        End If
    End Function

    ''' <summary>
    ''' Repeats parentpath until it returns its own input, which happens for a top-level url ending
    ''' in "/", because that "/" is stripped and then appended back.
    ''' </summary>
    Public Function rootpath(ByVal url As String) As String
        Dim t As String = Nothing
        Call copy(t, url)

        Do
            url = t
            t = parentpath(url)
        Loop While Not strsame(t, url, True)

        Return t
    End Function

    ''' <summary>
    ''' Only port "80" paired with protocol "http" counts as default, so urlnormalize drops it there
    ''' and keeps every other port.
    ''' </summary>
    Public Function matchDefaultPort(ByVal protocol As String, ByVal port As String) As Boolean
        Return strsame(port, Convert.ToString(80), False) AndAlso strsame(protocol, "http", False)
    End Function

    ''' <summary>
    ''' Rebuilds url in place from splitUrl's parts, filling in "http" when no protocol was found
    ''' and always writing "//" after the ":". An empty url raises a warning and is left as it was.
    ''' </summary>
    Public Function urlnormalize(ByRef url As String) As Boolean
        Dim protocol As String = Nothing
        Dim user As String = Nothing
        Dim password As String = Nothing
        Dim server As String = Nothing
        Dim port As String = Nothing
        Dim paths As New std.vector(Of String)
        Dim arguments As New std.vector(Of String)
        Dim position As String = Nothing
        Dim unknown As String = Nothing

        Dim i As Integer
        If splitUrl(url, protocol, user, password, server, port, paths, arguments, position, unknown) Then
            If isemptystring(protocol) Then protocol = "http"
            If matchDefaultPort(protocol, port) Then port = Nothing

            url = protocol
            url += ":"
            url += "//"
            ' A password is written only together with a user.
            If Not isemptystring(user) Then
                url += user
                If Not isemptystring(password) Then
                    url += ":" + password
                End If
                url += "@"
            End If
            url += server
            If Not isemptystring(port) Then
                url += ":" + port
            End If

            If paths.size > 0 Then
                ' A "." segment is dropped, and a segment directly followed by ".." is dropped
                ' along with it by advancing i past the "..". So "a/./b/../c" becomes "/a/c". Only
                ' one level collapses per pair, so "a/b/../.." gives "/a/..".
                For i = 0 To paths.size - 1
                    If Not strsame(paths(i), thislevelPathMark, True) Then
                        If i < paths.size - 1 _
                          AndAlso strsame(paths(i + 1), parentPathMark, True) Then
                            i += 1
                        Else
                            url += "/"
                            url += paths(i)
                        End If
                    End If
                Next
            ElseIf arguments.size > 0 Then
                url += "/"
            End If
            If arguments.size > 0 Then
                url += "?"
                ' Rejoins the arguments with "&", the separator splitUrl split them on.
                url += arguments.ToString("&")
            End If
            If Not isemptystring(position) Then
                url += "#"
                url += position
            End If

            If Not isemptystring(unknown) Then
                url += unknown
            End If

            Return True
        Else
            raiseError("cannot splitUrl, url " & url, errorHandle.errorType.warning, ChrW(0), False, 0)

            Return False
        End If
    End Function
#End Region

#Region "unittest"
    ''' <summary>
    ''' Reads URLs from the console until ReadLine returns Nothing at end of input and prints every
    ''' part splitUrl found; the output variables are reused from one line to the next.
    ''' </summary>
    Public Sub splitUrlUnitTest()
        Dim url As String = Nothing
        Dim protocol As String = Nothing
        Dim user As String = Nothing
        Dim password As String = Nothing
        Dim server As String = Nothing
        Dim port As String = Nothing
        Dim paths As std.vector(Of String)
        Dim arguments As std.vector(Of String)
        Dim position As String
        Dim unknown As String

        paths = Nothing
        arguments = Nothing
        position = Nothing
        unknown = Nothing

        Console.WriteLine("******* splitUrlUnitTest *******")
        url = Console.ReadLine

        While Not url Is Nothing
            Console.WriteLine("********************************")

            If splitUrl(url, protocol, user, password, server, port, paths, arguments, position, unknown) Then
                Console.WriteLine("url " + url)
                Console.WriteLine("protocol " + protocol)
                Console.WriteLine("user " + user)
                Console.WriteLine("password " + password)
                Console.WriteLine("server " + server)
                Console.WriteLine("port " + port)
                Console.WriteLine("paths " + paths.ToString(" / "))
                Console.WriteLine("arguments " + arguments.ToString(" & "))
                Console.WriteLine("position " + position)
                Console.WriteLine("unknown " + unknown)
            Else
                raiseError("cannot splitUrl, url " + url, errorHandle.errorType.warning, ChrW(0), False, 0)
            End If

            Console.WriteLine("********************************")
            url = Console.ReadLine
        End While
    End Sub

    ''' <summary>
    ''' Same console loop for splitDomains, printing the labels separated by spaces.
    ''' </summary>
    Public Sub splitDomainsUnitTest()
        Dim url As String = Nothing
        Dim domains As std.vector(Of String) = Nothing

        Console.WriteLine("**** splitDomainsUnitTest *****")
        url = Console.ReadLine

        While Not url Is Nothing
            Console.WriteLine("********************************")

            If splitDomains(url, domains) Then
                Console.WriteLine("domains " + domains.ToString(" "))
            Else
                raiseError("cannot splitDomains, url " + url, errorHandle.errorType.warning, ChrW(0), False, 0)
            End If

            Console.WriteLine("********************************")
            url = Console.ReadLine
        End While
    End Sub

    ''' <summary>
    ''' Same console loop for urlnormalize; url is replaced in place, so the printed line is the
    ''' normalized form.
    ''' </summary>
    Public Sub urlnormalizeUnitTest()
        Dim url As String = Nothing

        Console.WriteLine("***** urlnormalizeUnitTest *****")
        url = Console.ReadLine

        While Not url Is Nothing
            Console.WriteLine("********************************")

            If urlnormalize(url) Then
                Console.WriteLine("normalized url " + url)
            Else
                raiseError("cannot splitDomains, url " + url, errorHandle.errorType.warning, ChrW(0), False, 0)
            End If

            Console.WriteLine("********************************")
            url = Console.ReadLine
        End While
    End Sub
#End Region
End Module
End Namespace
