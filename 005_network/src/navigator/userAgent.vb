' Holds one fixed HTTP User-Agent header value as a constant.
Namespace navigator

Public Module userAgent

    Public Const ie6InWS2003 As String = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; WOW64; SV1; InfoPath.2; .NET CLR 2.0.50727; MS-RTC LM 8; .NET CLR 3.0.04506.30)"
End Module


End Namespace
