' Builds its slices from configuration before the base start runs, and on close aborts the slice
' cleaner thread.
Imports std
Imports _pool
Imports storoomc
Imports config_adv
Imports configParser

Public Class nodes_broadcast
    Inherits storoomDistrOper
    Public Overrides Sub start()
        common.nodesStart(Me)
        MyBase.start()
    End Sub
    Public Overrides function close() As Boolean
        slicesCleanerThread.Abort()
        Return True
    End Function
End Class
