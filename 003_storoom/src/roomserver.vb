Imports std
Imports config_adv
Imports configParser
Imports storoomc

Public Class roomserver
    Inherits storserver
    ''' <summary>
    ''' Defaults to 42332, one above the default storage machine port.
    ''' </summary>
    Protected Overrides Function serverport() As Integer
        Return config.parameter(Of Integer)("storoom", "port", 42332)
    End Function
    ''' <summary>
    ''' Connection limits reuse the talkHoldtime and talkLivetime keys that the nodes read.
    ''' </summary>
    Public Sub New()
        slices = storoom.slicemgr
        server.maxConnCount = config.parameter(Of Integer)("storoom", "connectionCount", 512)
        server.holdtime = config.parameter(Of Long)("storoom", "talkHoldtime", 60000)
        server.livetime = config.parameter(Of Long)("storoom", "talkLivetime", 4800000)
    End Sub
End Class
