' Encoding name strings; of these, only gb2312 is passed to GetEncoding in the encoding module.
Namespace encoding.name

Public Module name

    Public Const gb2312 As String = "gb2312"

    Public Const unicode As String = "utf-16"

    Public Const utf8 As String = "utf-8"

    Public Const utf7 As String = "utf-7"

    Public Const utf32 As String = "utf-32"

    Public Const utf8bom As String = "utf-8bom"
End Module


End Namespace
