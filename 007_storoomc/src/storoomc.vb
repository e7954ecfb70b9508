Option Explicit On
Option Strict On

Option Compare Binary

Imports System.Net.Sockets


Public Module storoomc

    Public Class talkTime

        Public Class room2node
            ''' <summary>
            ''' 1000 * 60 = 60000. The livetime below is 80 times this: 1000 * 60 * 5 * 16 =
            ''' 4800000.
            ''' </summary>
            Public Const holdtime As Long = 1000L * 60
            Public Const livetime As Long = 1000L * 60 * 5 * 16
        End Class

        Public Class client2room
            ''' <summary> specific for connection from node to client to avoid clientholdtime and remotenodeholdtime colliding at remotenode when experiencing network burst </summary>
            Public Const holdtime As Long = 1000L * 60 * 4
            ''' <summary>
            ''' 1000 * 60 * 4 = 240000, the same as holdtime and four times room2node.holdtime.
            ''' </summary>
            Public Const livetime As Long = 1000L * 60 * 4
        End Class

    End Class

    ''' <summary>
    ''' room is 1024 \ 2 = 512 and node is 1024 \ 8 = 128.
    ''' </summary>
    Public Class connectionCount
        ''' <summary> number of connections from one room to another room </summary>
        Public Const room As Integer = 1024 \ 2
        ''' <summary> number of connections from one node to one room </summary>
        Public Const node As Integer = 1024 \ 8
    End Class

End Module
