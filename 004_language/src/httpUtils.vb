' Fetches web pages over HTTP and turns them into text. readHttpWeb retries requestHttpWeb until a
' response arrives, then readHttpResponse decompresses gzip bodies. Without an explicit encoding,
' the text is decoded using the page's meta charset, then the response's content encoding, then
' its character set. Most methods run under On Error Resume Next, so failures surface as False or
' Nothing rather than exceptions. saveWebToMHT uses CDO and ADODB to save a page as one MHTML
' file.
Imports System.Net
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions

Public Module httpUtils
    ''' <summary>
    ''' Group 2 is the charset value. [^&lt;]* is greedy, so the value runs to the last double quote
    ''' before the next '&lt;'.
    ''' </summary>
    Public Const metaRegex As String = "<meta([^<]*)charset=""?([^<]*)" + """"
    Public Const pathseperator As Char = "/"c
    Public Const httpAddressHeader As String = "http://"
    Public Const httpsAddressHeader As String = "https://"
    Public Const protocolMark As Char = ":"c
    Public Const gzipCompress As String = "gzip"
    Public Const metaheader As String = "<meta "
    Public ReadOnly metaheaderLen As Integer = strlen(metaheader)

    ''' <summary>
    ''' Accepts a colon written literally or as the numeric HTML entity built from its character
    ''' code.
    ''' </summary>
    Public Function availableAddress(ByVal address As String) As Boolean
        Return address.IndexOf(protocolMark) <> -1 _
            OrElse address.IndexOf("&#" + Convert.ToString(AscW(protocolMark)) + ";") <> -1
    End Function

    ''' <summary>
    ''' And binds tighter than Or, so this reads as http-prefixed Or (includeHttps And
    ''' https-prefixed). Both sides are always evaluated.
    ''' </summary>
    Public Function availableHttpAddress(ByVal address As String, Optional ByVal includeHttps As Boolean = True) As Boolean
        Return strsame(address, httpAddressHeader, httpAddressHeader.Length, True) _
            Or includeHttps And strsame(address, httpsAddressHeader, httpsAddressHeader.Length, True)
    End Function

    Public Sub checkHttpAddress(ByRef address As String, Optional ByVal includeHttps As Boolean = True)
        If Not availableHttpAddress(address, includeHttps) Then
            address = httpAddressHeader + address
        End If
    End Sub

    ''' <summary>
    ''' Returns True, meaning dead, only when all checkTimes requests fail: the loop then finishes
    ''' with i equal to checkTimes. A checkTimes of 0 returns True without sending any request.
    ''' </summary>
    Public Function checkHttpDeadlink(ByVal address As String, Optional ByVal useProxy As Boolean = False, Optional ByVal proxy As String = Nothing, Optional ByVal checkTimes As Integer = 5) As Boolean
        Dim server As HttpWebResponse = Nothing
        Dim i As Integer
        If isdebugmode() Then
            raiseError("check dead link of url = " + address, errorHandle.errorType.information, ChrW(0), False, 0)
        End If
        For i = 0 To checkTimes - 1
            If requestHttpWeb(address, server, useProxy, proxy) Then
                Exit For
            End If
        Next
        If server IsNot Nothing Then
            server.Close()
        End If
        Return i = checkTimes
    End Function

    Public Function requestHttpWeb(ByVal address As String, ByRef response As HttpWebResponse, Optional ByVal useProxy As Boolean = False, Optional ByVal proxy As String = Nothing, Optional ByRef requestAddress As String = Nothing) As Boolean
        ' Any failing call is skipped, so a failed GetResponse leaves response as Nothing, and the
        ' return value reports that.
        On Error Resume Next
        Dim request As HttpWebRequest = Nothing
        checkHttpAddress(address, True)
        If isdebugmode() Then
            raiseError("request webpage from url = " + address, errorHandle.errorType.information, ChrW(0), False, 0)
        End If
        request = HttpWebRequest.Create(address)
        requestAddress = Convert.ToString(request.Address)
        ' An explicit proxy is used only when requested and non-empty. Otherwise the system proxy
        ' applies.
        If useProxy And Not isemptystring(proxy) Then
            request.Proxy = New WebProxy(proxy)
        Else
            request.Proxy = WebRequest.GetSystemWebProxy
        End If
        request.UserAgent = navigator.userAgent.ie6InWS2003
        response = request.GetResponse
        ' An error status leaves its response in the exception; it is closed to free its connection.
        Dim webError As WebException = convertor.convertor.cast(Of WebException)(Err.GetException(), False)
        If webError IsNot Nothing AndAlso webError.Response IsNot Nothing Then
            webError.Response.Close()
        End If
        request.KeepAlive = False
        Return response IsNot Nothing
    End Function

    Public Function responseMetaCharSet(ByVal responseStream As Stream, ByRef charset As String) As Boolean
        ' Only the first 512 characters are read, so a meta charset further into the page is not
        ' found.
        If responseStream IsNot Nothing AndAlso responseStream.CanRead Then
            Dim sr As StreamReader = Nothing
            sr = New StreamReader(responseStream)
            Dim str As String = vbNullString
            Dim buffsize As Integer = 1024 >> 1
            Dim buff As Char() = New Char(buffsize - 1) {}
            Dim readcount As Integer = sr.Read(buff, 0, buffsize)
            If readcount > 0 Then
                str = New String(buff, 0, readcount)
                Dim metaMatch As Match = Regex.Match(str, metaRegex, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                ' Without a match, Groups(2).Value is empty and the function returns False. When
                ' nothing is read, charset is left as passed in.
                charset = metaMatch.Groups(2).Value
            End If
            ' Closing the reader also closes responseStream, so callers must pass a stream they no
            ' longer need.
            closestream(sr)
            Return Not isemptystring(charset)
        End If
        Return False
    End Function

    Private Function readHttpResponseWithEncodingCheck(ByVal response As HttpWebResponse, ByVal responseStream As Stream, ByRef result As String, ByVal address As String) As Boolean
        On Error Resume Next
        Dim responseMemoryStream As MemoryStream = Nothing
        Dim bytes As bytes = Nothing
        ' The whole body is buffered so it can be read twice: once to sniff the charset and once
        ' to decode.
        If readstream(responseStream, bytes, -1, -1, -1, -1, Long.MaxValue, -1) Then
            responseMemoryStream = New MemoryStream(bytes.data)
        End If
        If responseMemoryStream IsNot Nothing Then
            closestream(responseStream)
            responseStream = responseMemoryStream
            Dim pageEncoding As System.Text.Encoding = Nothing
            If pageEncoding Is Nothing Then
                Dim charset As String = Nothing
                ' A fresh MemoryStream is used because responseMetaCharSet closes the stream it is
                ' given.
                responseMemoryStream = New MemoryStream(bytes.data)
                If responseMetaCharSet(responseMemoryStream, charset) Then
                    pageEncoding = System.Text.Encoding.GetEncoding(charset)
                End If
                closestream(responseMemoryStream)
            End If
            If pageEncoding Is Nothing Then
                ' Under On Error Resume Next, GetEncoding with an unknown name, such as "gzip" or
                ' an empty header, throws and leaves pageEncoding as Nothing. The next source is
                ' then tried.
                pageEncoding = System.Text.Encoding.GetEncoding(response.ContentEncoding)
            End If
            If pageEncoding Is Nothing Then
                pageEncoding = System.Text.Encoding.GetEncoding(response.CharacterSet)
            End If
            Dim sr As StreamReader = Nothing
            If pageEncoding IsNot Nothing Then
                sr = New StreamReader(responseStream, pageEncoding)
            Else
                sr = New StreamReader(responseStream)
            End If
            copy(result, sr.ReadToEnd)
            closestream(sr)
            closestream(responseStream)
            response.Close()
            readHttpResponseWithEncodingCheck = True
            Exit Function
        End If
        ' Reached only when the body could not be read into memory.
        raiseError("cannot get responseMemoryStream, url " + address, errorHandle.errorType.debug, ChrW(0), False, 0)
        closestream(responseStream)
        response.Close()
        readHttpResponseWithEncodingCheck = False
    End Function
    Public Function readHttpResponse(ByVal response As HttpWebResponse, ByRef result As String, ByVal address As String, Optional ByVal encoding As System.Text.Encoding = Nothing) As Boolean
        Dim responseStream As Stream = Nothing
        ' A gzip Content-Encoding is unwrapped before decoding. Other values are read as is.
        If strsame(response.ContentEncoding, gzipCompress, False) Then
            responseStream = New GZipStream(response.GetResponseStream, CompressionMode.Decompress)
        Else
            responseStream = response.GetResponseStream
        End If
        If responseStream IsNot Nothing Then
            ' An explicit encoding skips both buffering and charset sniffing.
            If encoding Is Nothing Then
                Return readHttpResponseWithEncodingCheck(response, responseStream, result, address)
            Else
                Dim sr As StreamReader = Nothing
                sr = New StreamReader(responseStream, encoding)
                result = sr.ReadToEnd
                closestream(sr)
                response.Close()
                Return True
            End If
        Else
            raiseError("cannot get responseStream, url " + address, errorHandle.errorType.debug, ChrW(0), False, 0)
            response.Close()
            Return False
        End If
    End Function

    Public Function readHttpWeb(ByVal address As String, ByRef result As String, Optional ByVal encoding As System.Text.Encoding = Nothing, Optional ByVal useProxy As Boolean = False, Optional ByVal proxy As String = Nothing, Optional ByVal requestTimes As Integer = 5, Optional ByRef requestAddress As String = Nothing, Optional ByRef responseAddress As String = Nothing) As Boolean
        On Error Resume Next
        Dim server As HttpWebResponse = Nothing
        Dim i As Integer
        ' result starts empty, so a call where no request succeeds returns an empty string.
        result = ""
        For i = 0 To requestTimes - 1
            If requestHttpWeb(address, server, useProxy, proxy, requestAddress) Then
                Exit For
            End If
        Next
        ' The loop exits early only on success, so i < requestTimes means server holds a response.
        If i < requestTimes Then
            ' ResponseUri reflects any redirects, so it can differ from address.
            responseAddress = Convert.ToString(server.ResponseUri)
            If isdebugmode() Then
                raiseError("get response from server, url = " + address, errorHandle.errorType.information, ChrW(0), False, 0)
            End If
            readHttpWeb = readHttpResponse(server, result, address, encoding)
            Exit Function
        End If
        raiseError("no response from server, url = " + address, errorHandle.errorType.debug, ChrW(0), False, 0)
        If server IsNot Nothing Then
            server.Close()
        End If
        readHttpWeb = False
    End Function

    Public Function readHttpWeb(ByVal url As String, ByRef content As String, ByVal retrytimes As Integer) As Boolean
        ' Each attempt makes up to 5 requests, so retrytimes 3 allows up to 15. Example: success
        ' on the third attempt leaves retrytimes at 1 and returns True. A retrytimes of 0 returns
        ' False without a request.
        While retrytimes > 0
            If readHttpWeb(url, content, Nothing, False, Nothing, 5, Nothing, Nothing) Then
                Exit While
            End If
            retrytimes -= 1
        End While
        Return retrytimes > 0
    End Function

    Public Function readHttpWebWithResponseUrl(ByRef url As String, ByRef content As String, ByVal retrytimes As Integer) As Boolean
        While retrytimes > 0
            ' url is passed as the responseAddress, so after a success it holds the final address
            ' after redirects.
            If readHttpWeb(url, content, Nothing, False, Nothing, 5, Nothing, url) Then
                Exit While
            End If
            retrytimes -= 1
        End While
        Return retrytimes > 0
    End Function

    ''' <summary>
    ''' Builds the MHTML body from the URL with CDO and writes it through the message's ADODB
    ''' stream, overwriting outputFile.
    ''' </summary>
    Public Function saveWebToMHT(ByVal address As String, ByVal outputFile As String) As Boolean
        On Error Resume Next
        Dim msg As New CDO.Message
        checkHttpAddress(address, True)
        raiseError("save webpage to mht from url = " + address, errorHandle.errorType.warning, ChrW(0), False, 0)
        msg.Configuration = New CDO.Configuration
        msg.CreateMHTMLBody(address, CDO.CdoMHTMLFlags.cdoSuppressAll, "", "")
        ' A page that cannot be fetched is a failure, and an existing outputFile is kept.
        If Err.Number <> 0 Then Return False
        msg.GetStream.SaveToFile(outputFile, ADODB.SaveOptionsEnum.adSaveCreateOverWrite)
        ' A page that cannot be saved is a failure.
        Return Err.Number = 0 AndAlso msg.GetStream IsNot Nothing
    End Function

End Module
