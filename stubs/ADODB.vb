' Stand-in for the ADODB COM library's Stream, which has no COM here: holds bytes and writes them
' to a file.
Namespace ADODB
    Public Enum SaveOptionsEnum
        adSaveCreateOverWrite = 2
    End Enum

    Public Class Stream
        Private ReadOnly data() As Byte

        Public Sub New(ByVal data() As Byte)
            Me.data = data
        End Sub

        Public Sub SaveToFile(ByVal fileName As String, ByVal options As SaveOptionsEnum)
            IO.File.WriteAllBytes(fileName, data)
        End Sub
    End Class
End Namespace
