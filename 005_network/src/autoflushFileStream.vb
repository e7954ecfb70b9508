''' <summary>
''' Wraps FileStream with two of its constructor shapes and overrides Close so that buffered data is
''' flushed before the base close runs; On Error Resume Next lets the base close still run if Flush
''' fails.
''' </summary>
Public Class autoflushFileStream
    Inherits System.IO.FileStream

    Public Sub New(ByVal path As String, ByVal mode As System.IO.FileMode, ByVal access As System.IO.FileAccess, ByVal share As System.IO.FileShare)
        MyBase.New(path, mode, access, share)
    End Sub

    Public Sub New(ByVal path As String, ByVal mode As System.IO.FileMode, ByVal access As System.IO.FileAccess, ByVal share As System.IO.FileShare, ByVal bufferSize As Integer, ByVal useAsync As Boolean)
        MyBase.New(path, mode, access, share, bufferSize, useAsync)
    End Sub

    Public Overrides Sub Close()
        On Error Resume Next
        Me.Flush()
        MyBase.Close()
    End Sub
End Class
