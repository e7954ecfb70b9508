Imports client = storoomc.storclient.storclient

''' <summary>
''' Starts two nodes and one room in broadcast mode over them. The nodes are added to programs
''' before the room, and Dispose ends them all without checking exit codes.
''' </summary>
Public Class broadcastFixture
    Implements IDisposable
    Public ReadOnly nodePorts() As Integer = {freePort(), freePort()}
    Public ReadOnly port As Integer = freePort()
    Public ReadOnly programs As New List(Of Process)()

    Public Sub New()
        For Each p As Integer In nodePorts
            programs.Add(startNode(p))
        Next
        programs.Add(startRoom(roomIni(port, "broadcast", nodePorts), port))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In programs
            terminate(p)
        Next
    End Sub
End Class

''' <summary>
''' The tests in this class run against one shared room and node pair, so each key starts with bc-
''' and carries its own suffix.
''' </summary>
Public Class broadcastTest
    Implements IClassFixture(Of broadcastFixture)
    Private ReadOnly f As broadcastFixture

    Public Sub New(ByVal f As broadcastFixture)
        Me.f = f
    End Sub

    Private Function readText(ByVal key As String) As String
        Dim b As bytes = Nothing
        Check.Equal(returnValue.success, client.read(host, f.port, key, b))
        Return text(b)
    End Function

    <Fact>
    Public Sub eachKeyLandsOnExactlyOneNode()
        For i As Integer = 0 To 5
            Check.Equal(returnValue.success, client.write(host, f.port, "bc-" + CStr(i), text("v" + CStr(i))))
        Next
        For i As Integer = 0 To 5
            Dim holders As Integer = 0
            For Each p As Integer In f.nodePorts
                If client.seek(host, p, "bc-" + CStr(i)) = returnValue.success Then
                    holders += 1
                End If
            Next
            Check.Equal(1, holders)
            Check.Equal("v" + CStr(i), readText("bc-" + CStr(i)))
        Next
    End Sub

    <Fact>
    Public Sub seekSizeofModifyDeleteAndList()
        Check.Equal(returnValue.success, client.write(host, f.port, "bc-k", text("1234")))
        Check.Equal(returnValue.success, client.seek(host, f.port, "bc-k"))
        Check.Equal(returnValue.fail, client.seek(host, f.port, "bc-none"))
        Dim size As ULong
        Check.Equal(returnValue.success, client.sizeof(host, f.port, "bc-k", size))
        Check.Equal(4UL, size)
        Check.Equal(returnValue.success, client.modify(host, f.port, "bc-k", text("changed")))
        Check.Equal("changed", readText("bc-k"))
        ' Wherever the room placed bc-k and bc-other, listing through the room must show both of
        ' them.
        Dim keys As vector(Of String) = Nothing
        Check.Equal(returnValue.success, client.write(host, f.port, "bc-other", text("o")))
        Check.Equal(returnValue.success, client.list(host, f.port, keys))
        Check.NotEqual(-1, keys.find("bc-k"))
        Check.NotEqual(-1, keys.find("bc-other"))
        Check.Equal(returnValue.success, client.delete(host, f.port, "bc-k"))
        Dim b As bytes = Nothing
        Check.Equal(returnValue.fail, client.read(host, f.port, "bc-k", b))
    End Sub

    <Fact>
    Public Sub statesCombineTheNodes()
        Check.Equal(returnValue.success, client.write(host, f.port, "bc-st", text("abc")))
        Dim roomv, nodev, sum As ULong
        ' The room's value size must equal the sum of the two nodes' value sizes. sum starts at
        ' the ULong default of 0.
        Check.Equal(returnValue.success, client.valuesize(host, f.port, roomv))
        For Each p As Integer In f.nodePorts
            Check.Equal(returnValue.success, client.valuesize(host, p, nodev))
            sum += nodev
        Next
        Check.Equal(sum, roomv)
        Dim cap, all, unhealthy As ULong
        Check.Equal(returnValue.success, client.capacity(host, f.port, cap))
        Check.True(cap > 0UL)
        Check.Equal(returnValue.fail, client.full(host, f.port))
        Check.Equal(returnValue.fail, client.empty(host, f.port))
        Check.Equal(returnValue.success, client.status(host, f.port, all, unhealthy))
        ' status counts both configured nodes, and none of them is unhealthy.
        Check.Equal(2UL, all)
        Check.Equal(0UL, unhealthy)
        Check.Equal(returnValue.success, client.health(host, f.port))
    End Sub
End Class

''' <summary>
''' xUnit creates a class fixture per test class, so this class gets its own nodes and room, and
''' retire here leaves broadcastTest's nodes untouched.
''' </summary>
Public Class roomLifeTest
    Implements IClassFixture(Of broadcastFixture)
    Private ReadOnly f As broadcastFixture

    Public Sub New(ByVal f As broadcastFixture)
        Me.f = f
    End Sub

    <Fact>
    Public Sub retireThroughTheRoomEmptiesBothNodes()
        For i As Integer = 0 To 3
            Check.Equal(returnValue.success, client.write(host, f.port, "rt-" + CStr(i), text("x")))
        Next
        ' Retire sent to the room must empty every node behind it, which is checked on each node
        ' directly.
        Check.Equal(returnValue.success, client.retire(host, f.port))
        For Each p As Integer In f.nodePorts
            Check.Equal(returnValue.success, client.empty(host, p))
        Next
    End Sub
End Class

''' <summary>
''' Runs a room in fixpoint mode over two nodes that already hold keys, and checks that every
''' command sent to the room reaches the right node.
''' </summary>
Public Class fixpointTest
    <Fact>
    Public Sub keysOnTheNodesAreFoundAndEveryCommandRoutesByTheMap()
        Dim nodePorts() As Integer = {freePort(), freePort()}
        Dim port As Integer = freePort()
        Dim folder As String = newFolder()
        Dim programs As New List(Of Process)()
        Try
            For Each p As Integer In nodePorts
                programs.Add(startNode(p))
            Next
            ' These keys go straight to the nodes before the room exists, so the room must find
            ' them on its own.
            Check.Equal(returnValue.success, client.write(host, nodePorts(0), "fp-before0", text("zero")))
            Check.Equal(returnValue.success, client.write(host, nodePorts(1), "fp-before1", text("one")))
            programs.Add(startRoom(roomIni(port, "fixpoint", nodePorts), port, folder))
            Dim b As bytes = Nothing
            Check.Equal(returnValue.success, client.read(host, port, "fp-before1", b))
            Check.Equal("one", text(b))
            Check.Equal(returnValue.success, client.seek(host, port, "fp-before0"))

            Check.Equal(returnValue.success, client.write(host, port, "fp-new", text("abc")))
            Check.Equal(returnValue.success, client.read(host, port, "fp-new", b))
            Check.Equal("abc", text(b))
            ' A second write appends, in either order, just as on a single node.
            Check.Equal(returnValue.success, client.write(host, port, "fp-new", text("def")))
            Check.Equal(returnValue.success, client.read(host, port, "fp-new", b))
            Check.Contains(text(b), {"abcdef", "defabc"})
            Check.Equal(returnValue.success, client.modify(host, port, "fp-new", text("modified")))
            Check.Equal(returnValue.success, client.read(host, port, "fp-new", b))
            Check.Equal("modified", text(b))
            Dim size As ULong
            Check.Equal(returnValue.success, client.sizeof(host, port, "fp-new", size))
            ' Eight bytes, the length of "modified", which replaced the appended value.
            Check.Equal(8UL, size)
            Dim keys As vector(Of String) = Nothing
            Check.Equal(returnValue.success, client.list(host, port, keys))
            ' The nodes are fresh, so the list holds exactly fp-before0, fp-before1 and fp-new.
            Check.Equal(3L, keys.size())
            Check.Equal(returnValue.success, client.delete(host, port, "fp-new"))
            Check.Equal(returnValue.fail, client.seek(host, port, "fp-new"))
            Check.Equal(returnValue.fail, client.read(host, port, "fp-new", b))
            Check.Equal(returnValue.success, client.close(host, port))
            Check.Equal(returnValue.success, client.open(host, port))
            ' programs(2) is the room, added after the two nodes. It must exit with code 0 and log
            ' its stop message. The Finally block calls terminate on it again.
            Check.Equal(0, terminate(programs(2)))
            Check.Contains("storserver.server will be stop", logText(folder))
        Finally
            For Each p As Process In programs
                terminate(p)
            Next
        End Try
    End Sub
End Class

Public Class roomNodesTest
    <Fact>
    Public Sub aNodeThatIsDownAndComesBack()
        Dim nodePorts() As Integer = {freePort(), freePort()}
        Dim folders() As String = {newFolder(), newFolder()}
        Dim port As Integer = freePort()
        Dim nodes() As Process = {startNode(nodePorts(0), folders(0)), startNode(nodePorts(1), folders(1))}
        Dim room As Process = Nothing
        Try
            Check.Equal(returnValue.success, client.write(host, nodePorts(0), "up-key", text("up")))
            Check.Equal(returnValue.success, client.write(host, nodePorts(1), "down-key", text("down")))
            ' The room starts after the keys are written straight to the nodes. Node 1 is then
            ' stopped while the room runs.
            room = startRoom(roomIni(port, "fixpoint", nodePorts), port)
            terminate(nodes(1))
            Dim b As bytes = Nothing
            ' Retried through eventually, the room must keep serving up-key from the node that is
            ' still up.
            Check.True(eventually(Function() client.read(host, port, "up-key", b) = returnValue.success AndAlso text(b) = "up"))
            ' The same folder is reused, so the restarted node still holds down-key, and the room
            ' must serve it again once the node is back.
            nodes(1) = startNode(nodePorts(1), folders(1))
            Check.True(eventually(Function() client.read(host, port, "down-key", b) = returnValue.success AndAlso text(b) = "down"))
        Finally
            For Each p As Process In nodes
                terminate(p)
            Next
            ' room stays Nothing if startRoom throws, so only a room that was started is
            ' terminated.
            If room IsNot Nothing Then
                terminate(room)
            End If
        End Try
    End Sub

    <Fact>
    Public Sub aDuplicateNameIsReportedAndAddedOnce()
        Dim nodePort As Integer = freePort()
        Dim port As Integer = freePort()
        Dim folder As String = newFolder()
        ' The machine list names a twice. The address line carries the trailing text " ; the
        ' node", and the write and read below can only succeed if the room still reaches the node
        ' at host.
        Dim ini As String = "[storoom]" + vbLf + "port=" + CStr(port) + vbLf + "machinelist=a,a" + vbLf +
            "machineaddress_a=" + host + " ; the node" + vbLf + "machineport_a=" + CStr(nodePort) + vbLf
        Dim node As Process = startNode(nodePort)
        Dim room As Process = startRoom(ini, port, folder)
        Try
            Dim all, unhealthy As ULong
            Check.Equal(returnValue.success, client.status(host, port, all, unhealthy))
            ' The duplicate name is counted once, and the log reports it.
            Check.Equal(1UL, all)
            Check.Contains("found a duplicate machine in machinelist", logText(folder))
            Check.Equal(returnValue.success, client.write(host, port, "dup-k", text("v")))
            Dim b As bytes = Nothing
            Check.Equal(returnValue.success, client.read(host, port, "dup-k", b))
            Check.Equal("v", text(b))
        Finally
            terminate(room)
            terminate(node)
        End Try
    End Sub
End Class
