Public Module configDeleted
    ''' <summary>
    ''' Called when a program's config file is reported deleted. A file that is back within a
    ''' second, as when an editor replaces it, keeps the program running; otherwise the program
    ''' should stop, and True says so.
    ''' </summary>
    Public Function configDeletedOperation(ByVal configfile As String) As Boolean
        sleep(1000)
        If IO.File.Exists(configfile) Then
            raiseError("config file " + configfile + " is still there, keep running.", errorHandle.errorType.warning)
            Return False
        End If
        raiseError("config file " + configfile + " has been deleted, shut down.", errorHandle.errorType.warning)
        Return True
    End Function
End Module
