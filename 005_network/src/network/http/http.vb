' Scheme names, address prefixes and default port 80 for HTTP; the network module holds the same
' values.
Namespace network.http

Public Module http

    Public Const httpProtocol As String = "http"

    Public Const httpsProtocol As String = "https"

    Public Const httpAddressHeader As String = "http://"

    Public Const httpsAddressHeader As String = "https://"

    Public Const httpPort As Int32 = 80
End Module


End Namespace
