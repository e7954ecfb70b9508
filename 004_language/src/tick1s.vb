''' <summary>
''' Calls that timer3 runs once a second.
''' </summary>
Public Module tick1s
    Public Const interval As ULong = 1000

    Public Function addcall(ByVal tickfunc As timer2.timer2Tick) As Guid
        Return timer3.addcall(tickfunc, interval)
    End Function
End Module
