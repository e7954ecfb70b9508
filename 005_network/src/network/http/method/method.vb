' HTTP request method names as constants; GET is written in brackets because Get is a Visual Basic
' keyword.
Namespace network.http.method

Public Module method

    Public Const [GET] As String = "GET"

    Public Const HEAD As String = "HEAD"

    Public Const POST As String = "POST"

    Public Const PUT As String = "PUT"

    Public Const [DELETE] As String = "DELETE"

    Public Const TRACE As String = "TRACE"

    Public Const OPTIONS As String = "OPTIONS"
End Module


End Namespace
