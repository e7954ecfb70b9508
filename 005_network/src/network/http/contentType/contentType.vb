Namespace network.http.contentType

''' <summary>
''' Exposes MIME type strings as constants, so each caller sends identical header text.
''' </summary>
Public Module contentType

    ''' <summary>
    ''' Carries no charset parameter, unlike texthtmlUtf8 below.
    ''' </summary>
    Public Const texthtml As String = "text/html"

    ''' <summary>
    ''' Already carries the charset parameter; don't append another one.
    ''' </summary>
    Public Const texthtmlUtf8 As String = "text/html; charset=utf-8"

    Public Const textxml As String = "text/xml"

    Public Const textcss As String = "text/css"

    Public Const textjavascript As String = "text/javascript"


    Public Const audiomp3 As String = "audio/mp3"

    Public Const imagejpeg As String = "image/jpeg"

    ''' <summary>
    ''' Sits in the application tree with an +xml suffix, unlike textxml.
    ''' </summary>
    Public Const rssxml As String = "application/rss+xml"
End Module


End Namespace
