Imports room = storoomc.storoom.storoom

Public Class clientTest
    ''' <summary>
    ''' Shared because getstoroom goes to room.initial as a plain callback; each test sets roomPort
    ''' and answer before calling initial, to steer what the client is told.
    ''' </summary>
    Private Shared roomPort As Integer
    Private Shared answer As Boolean

    ''' <summary>
    ''' The client asks this for host, port and retry count; returning answer as False tells it
    ''' there is no room to use.
    ''' </summary>
    Private Shared Function getstoroom(ByRef host As String, ByRef port As Integer, ByRef retrytimes As Long) As Boolean
        host = programs.host
        port = roomPort
        retrytimes = 2
        Return answer
    End Function

    <Fact>
    Public Sub aCallerStoresAndReadsThroughARoom()
        Dim nodePort As Integer = freePort()
        roomPort = freePort()
        Dim node As Process = startNode(nodePort)
        ' The node starts first and the room's ini names the node's port, so each run gets its own
        ' fresh pair on free ports.
        Dim roomProgram As Process = startRoom(roomIni(roomPort, "broadcast", nodePort), roomPort)
        Try
            answer = True
            room.initial(AddressOf getstoroom)
            Check.True(room.write("cl-a", text("first")))
            Check.True(room.write("cl-b", text("second")))
            Dim b As bytes = Nothing
            Check.True(room.read("cl-a", b))
            Check.Equal("first", text(b))
            Check.True(room.modify("cl-b", text("changed")))
            Check.True(room.read("cl-b", b))
            Check.Equal("changed", text(b))
            Check.True(room.seek("cl-a"))
            ' A key never written gives False from both seek and read.
            Check.False(room.seek("cl-none"))
            Check.False(room.read("cl-none", b))
            Dim keys As vector(Of String) = Nothing
            Check.True(room.list(keys))
            ' Two keys, because this run wrote only cl-a and cl-b into a fresh room.
            Check.Equal(2L, keys.size())
        Finally
            ' The room stops before the node it was started against.
            terminate(roomProgram)
            terminate(node)
        End Try
    End Sub

    <Fact>
    Public Sub noRoomFromGetstoroomSendsNothing()
        ' Port 0 lets the system choose a free port; the listener only watches for incoming
        ' connections.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        roomPort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        answer = False
        room.initial(AddressOf getstoroom)
        Check.False(room.write("x", text("y")))
        Check.False(room.seek("x"))
        ' Nothing pending after 200 ms shows that neither write nor seek reached the port.
        Threading.Thread.Sleep(200)
        Check.False(listener.Pending())
        listener.Stop()
    End Sub
End Class
