Imports storoomc

''' <summary>
''' The node's own server: serves the slice manager on the [stornode] port.
''' </summary>
Public Class nodeserver
    Inherits storserver
    ''' <summary>
    ''' Defaults to 42331, the port a room dials by default.
    ''' </summary>
    Protected Overrides Function serverport() As Integer
        Return config.parameter(Of Integer)("stornode", "port", 42331)
    End Function
    Public Sub New()
        slices = stornode.slicemgr
        server.maxConnCount = config.parameter(Of Integer)("stornode", "connectionCount", 512)
        server.holdtime = config.parameter(Of Long)("stornode", "talkHoldtime", talkTime.room2node.holdtime)
        server.livetime = config.parameter(Of Long)("stornode", "talkLivetime", talkTime.room2node.livetime)
    End Sub
End Class
