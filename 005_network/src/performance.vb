Public Module performance
    Private last As Date = Now()

    ''' <summary>
    ''' Writes msg with the milliseconds since the last checkpoint, when output is True, and
    ''' returns them. obj, when given, is named in the line.
    ''' </summary>
    Public Function perfCheckPoint(ByVal obj As Object, ByVal msg As String,
                                   Optional ByVal output As Boolean = True,
                                   Optional ByVal additionaljump As Integer = 0) As Double
        Dim n As Date = Now()
        Dim ms As Double = (n - last).TotalMilliseconds
        last = n
        If output Then
            If obj IsNot Nothing Then
                msg = Convert.ToString(obj) + " " + msg
            End If
            raiseError(msg + ", " + Convert.ToString(ms) + "ms", errorHandle.errorType.debug, additionaljump:=additionaljump + 1)
        End If
        Return ms
    End Function
End Module
