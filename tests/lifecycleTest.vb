Imports client = storoomc.storclient.storclient
Imports Mono.Unix.Native

Public Class lifecycleTest
    <Fact>
    Public Sub ctrlCAndSigtermStopCleanly()
        Dim nodePort As Integer = freePort()
        Dim nodeFolder As String = newFolder()
        Dim node As Process = startNode(nodePort, nodeFolder)
        Dim port As Integer = freePort()
        Dim folder As String = newFolder()
        ' The room lists the node, and startRoom returns only after the room reports all its nodes
        ' healthy.
        Dim room As Process = startRoom(roomIni(port, "broadcast", nodePort), port, folder)
        ' The programs take signals once their start is over, a moment after they listen.
        Threading.Thread.Sleep(2000)
        ' SIGTERM goes to the room and SIGINT to the node, so both signals are exercised; each
        ' program must exit with code 0.
        Dim roomExit As Integer = terminate(room, Signum.SIGTERM)
        Check.Equal(0, terminate(node, Signum.SIGINT))
        Check.Equal(0, roomExit)
        ' Both logs must show the start message and the shutdown message.
        For Each f As String In {nodeFolder, folder}
            Dim log As String = logText(f)
            Check.Contains("storserver.server will be started on port", log)
            Check.Contains("terminating signal caught, start shutdown.", log)
        Next
    End Sub

    <Fact>
    Public Sub anEditedNodePortIsServedAfterTheReload()
        Dim port As Integer = freePort()
        Dim folder As String = newFolder()
        Dim node As Process = startNode(port, folder)
        Try
            ' Written through the original port, so the value is stored before the port changes.
            Check.Equal(returnValue.success, client.write(host, port, "moved", text("along")))
            Dim newPort As Integer = freePort()
            ' Rewriting stornode.ini with a new port makes the running node serve on that port,
            ' and the value written before the change is still readable there.
            IO.File.WriteAllText(IO.Path.Combine(folder, "stornode.ini"), nodeIni(newPort))
            Dim b As bytes = Nothing
            Check.True(eventually(Function() client.read(host, newPort, "moved", b, 2000, 2000) = returnValue.success))
            Check.Equal("along", text(b))
        Finally
            Check.Equal(0, terminate(node))
        End Try
    End Sub

    <Fact>
    Public Sub aRoomSwitchedToFixpointRoutesByTheKeyMap()
        Dim nodePort As Integer = freePort()
        Dim node As Process = startNode(nodePort)
        Dim port As Integer = freePort()
        Dim folder As String = newFolder()
        ' Broadcast mode at first: a key written straight to the node, bypassing the room, is
        ' still found by the room's seek.
        Dim room As Process = startRoom(roomIni(port, "broadcast", nodePort), port, folder)
        Try
            Check.Equal(returnValue.success, client.write(host, nodePort, "early", text("e")))
            Check.Equal(returnValue.success, client.seek(host, port, "early"))
            ' After the switch to fixpoint, the room imports its key list from the nodes. A key
            ' present then ("early") is found, while one written to the node afterwards ("late")
            ' is not.
            IO.File.WriteAllText(IO.Path.Combine(folder, "storoom.ini"), roomIni(port, "fixpoint", nodePort))
            Check.True(eventually(Function() logText(folder).Contains("finish import list from stornodes.")))
            Check.True(eventually(Function() client.seek(host, port, "early", 2000, 2000) = returnValue.success))
            Check.Equal(returnValue.success, client.write(host, nodePort, "late", text("l")))
            Check.Equal(returnValue.fail, client.seek(host, port, "late"))
        Finally
            terminate(room)
            terminate(node)
        End Try
    End Sub

    <Fact>
    Public Sub aDeletedConfigStopsTheProgram()
        Dim port As Integer = freePort()
        Dim folder As String = newFolder()
        Dim node As Process = startNode(port, folder)
        ' Deleting the config file makes the node exit on its own within 30 s; the terminate after
        ' it only cleans up if it did not.
        IO.File.Delete(IO.Path.Combine(folder, "stornode.ini"))
        Dim stopped As Boolean = node.WaitForExit(30000)
        terminate(node)
        Check.True(stopped)
        Check.Contains("has been deleted, shut down.", logText(folder))
    End Sub
End Class
