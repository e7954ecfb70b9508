' Names the keys of the storoom configuration section, the two seek type values, and the fallback
' used for each key when the configuration lacks it. Keys ending in an underscore are prefixes:
' nodesStart appends a machine name from machinelist to form a per-machine key.
Imports System

Namespace configNaming.storoom
    Public Module storoom
        Public Const name as string = "storoom"
        Public Const port as string = "port"
        Public Const seektype as string = "seektype"
        Public Const reimportListAfterHealth as string = "reimportListAfterHealth"
        Public Const enablecache as string = "enablecache"
        Public Const machinelist as string = "machinelist"
        Public Const machineaddress as string = "machineaddress_"
        Public Const machineport as string = "machineport_"
        Public Const machineTalkCount as string = "machinetalkcount_"
        Public Const distributeOperationHoldtime as string = "distributeOperationHoldtime"
        Public Const talkHoldtime as string = "talkHoldtime"
        Public Const talkLivetime As string = "talkLivetime"
        Public Const connectionCount as string = "connectionCount"
    End Module
End Namespace

Namespace configNaming.storoom.seektypeDefinition
    Public Module seektype
        Public Const broadcast as string = "broadcast"
        Public Const fixpoint as string = "fixpoint"
    End Module
End Namespace

Namespace configNaming.storoom.defaultValue
    ''' <summary>
    ''' The fallbacks passed to config.parameter. The listening port 42332 differs from the
    ''' default machine port 42331, so the coordinator and one local storage machine do not clash.
    ''' </summary>
    Public Module defaultValue
        Public Const port as Integer = 42332
        ''' <summary>
        ''' The default seek type is one of the two values defined in seektypeDefinition.
        ''' </summary>
        Public Const seektype As String = configNaming.storoom.seektypeDefinition.seektype.broadcast
        ''' <summary>
        ''' When true, nodes_fixpoint registers its health handler so that a recovered slice's list
        ''' is imported again.
        ''' </summary>
        Public Const reimportListAfterHealth As Boolean = True
        Public Const enablecache As Boolean = True
        Public Const machinelist As String = "localhost"
        Public Const machineaddress As String = "localhost"
        Public Const machineport As Integer = 42331
        ''' <summary>
        ''' The per-machine talk count, assigned to each node's maxTalkCount.
        ''' </summary>
        Public Const machineTalkCount As Integer = 64
        Public Const distributeOperationHoldtime as long = 56000
        Public Const talkHoldtime As Long = 60000
        Public Const talkLivetime As Long = 4800000
        ''' <summary>
        ''' roomserver reads this as the server's maximum connection count.
        ''' </summary>
        Public Const connectionCount As Integer = 512
    End Module
End Namespace
