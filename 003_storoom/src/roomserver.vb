' Runs the storage server on the configured storoom port. It serves the slice manager held by
' storoom and limits connections by connectionCount.
Imports std
Imports config_adv
Imports configParser
Imports storoomc

Public Class roomserver
    Inherits storserver
    Protected Overrides Function serverport() As Integer
        Return config.parameter(Of Integer)(configNaming.storoom.name, configNaming.storoom.port, configNaming.storoom.defaultValue.port)
    End Function
    Public Sub New()
        slices = storoom.slicemgr
        server.maxConnCount = config.parameter(Of Integer)(configNaming.storoom.name, configNaming.storoom.connectionCount, configNaming.storoom.defaultValue.connectionCount)
        ' Uses the same talkHoldtime and talkLivetime keys that nodesStart applies to each storage
        ' node.
        server.holdtime = config.parameter(Of Long)(configNaming.storoom.name, configNaming.storoom.talkHoldtime, configNaming.storoom.defaultValue.talkHoldtime)
        server.livetime = config.parameter(Of Long)(configNaming.storoom.name, configNaming.storoom.talkLivetime, configNaming.storoom.defaultValue.talkLivetime)
    End Sub
End Class
