Public Module unhandledException
    Public Delegate Sub UnhandledExceptionDelegate(ByVal ex As Exception)

    ''' <summary>
    ''' d is called with the exception when the process meets one that nothing catches.
    ''' </summary>
    Public Sub registerUnhandledException(ByVal d As UnhandledExceptionDelegate)
        If d Is Nothing Then
            Return
        End If
        AddHandler AppDomain.CurrentDomain.UnhandledException,
            Sub(sender As Object, e As UnhandledExceptionEventArgs) d(TryCast(e.ExceptionObject, Exception))
    End Sub
End Module
