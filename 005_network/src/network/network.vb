' Scheme names, separators and markers for building and splitting URLs and HTML, plus a few fixed
' page and host names.
Namespace network

Public Module network

    Public Const httpProtocol As String = "http"

    Public Const httpsProtocol As String = "https"

    Public Const protocolMark As Char = ":"c

    Public Const gzipCompress As String = "gzip"

    Public Const ieBlankPage As String = "about:blank"

    Public Const localhost As String = "localhost"

    Public Const metaheader As String = "<meta "


    Public Const domainSeperator As Char = "."c

    Public Const pathSeperator As Char = "/"c

    Public Const questionMark As Char = "?"c

    Public Const argumentSeperator As Char = "&"c

    Public Const argumentNameValueSeperator As Char = "="c


    Public Const userMark As Char = "@"c

    Public Const userPasswordSeperator As Char = ":"c

    Public Const portMark As Char = ":"c

    Public Const httpPort As Int32 = 80


    Public Const httpAddressHeader As String = "http://"

    Public Const httpsAddressHeader As String = "https://"

    Public Const linkPositionMark As Char = "#"c

    Public Const parentPathMark As String = ".."

    Public Const thislevelPathMark As Char = "."c
End Module

End Namespace
