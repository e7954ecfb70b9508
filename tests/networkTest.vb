Imports System.Threading.Tasks

Public Class networkTest
    ''' <summary>
    ''' Server side of the round trip. It uppercases field 0, adds one to field 1, echoes field 2
    ''' and replies with field 3's size, which the client reads back as a Long.
    ''' </summary>
    Private Shared Sub answer(ByVal h As tcpServer.talkHandle)
        Dim d As nettransData = h.receiveData
        Dim reply As New nettransData()
        reply.insert(d.take(Of String)(0).ToUpper())
        reply.insert(d.take(Of Integer)(1) + 1)
        reply.insert(d.take(2))
        reply.insert(d.take(3).size)
        h.return(reply)
    End Sub

    Private Shared Function request(ByVal talk As tcpTalk, ByVal s As String, ByVal i As Integer) As Boolean
        ' sendData is cleared first because the same tcpTalk is reused across requests; the fourth
        ' field is an empty bytes.
        talk.sendData.clear()
        talk.sendData.insert(s)
        talk.sendData.insert(i)
        talk.sendData.insert(New bytes(New Byte() {0, 1, 255}))
        talk.sendData.insert(New bytes())
        Return talk.talk()
    End Function

    <Fact>
    Public Sub fieldsGoThroughTcpTalkAndBack()
        Dim port As Integer = freePort()
        Dim server As New tcpServer2()
        AddHandler server.receive, AddressOf answer
        Check.True(server.start(port))
        ' A second server on a port already in use fails to start.
        Check.False(New tcpServer2().start(port))
        Dim shown As New nettransData()
        ' display shows a Nothing bytes and an empty bytes alike, each with size 0.
        shown.insert(CType(Nothing, bytes))
        shown.insert(New bytes())
        Check.Equal("{fieldCount}2...|{0}...|{0}", shown.display())
        Dim talk As New tcpTalk()
        talk.host = host
        talk.port = port
        talk.holdtime = 5000
        Try
            ' Two rounds on one tcpTalk show that a reused talk sends fresh data and gets a fresh
            ' reply.
            For Each i As Integer In {41, 7}
                Check.True(request(talk, "abc", i))
                Check.Equal(4L, talk.receiveData.fieldCount())
                Check.Equal("ABC", talk.receiveData.take(Of String)(0))
                Check.Equal(i + 1, talk.receiveData.take(Of Integer)(1))
                Check.Equal(New Byte() {0, 1, 255}, talk.receiveData.take(2).data)
                ' The empty bytes' size comes back as 0.
                Check.Equal(0L, talk.receiveData.take(Of Long)(3))
            Next
        Finally
            server.stop()
        End Try
    End Sub

    <Fact>
    Public Sub aTalkToNobodyFailsWithinItsHoldTime()
        Dim talk As New tcpTalk()
        talk.host = host
        talk.port = freePort()
        talk.holdtime = 1000
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' A port nobody listens on makes the talk fail within the 1 s hold time, plus some margin.
        Check.False(request(talk, "x", 1))
        Check.True(sw.ElapsedMilliseconds < 3000)
    End Sub

    <Fact>
    Public Sub aGateRelaysToAnotherPort()
        Dim port As Integer = freePort()
        Dim node As Process = startNode(port)
        Dim gate As New tcpTalkGate()
        gate.destaddress = host
        gate.destport = CStr(port)
        Dim gatePort As Integer = freePort()
        Check.True(gate.start(gatePort))
        Try
            Dim talk As New tcpTalk()
            talk.host = host
            talk.port = gatePort
            talk.holdtime = 5000
            ' The gate forwards the message to the node on destport and hands back the node's
            ' reply, which is suc for hlt.
            talk.sendData.insert("hlt")
            Check.True(talk.talk())
            Check.Equal("suc", talk.receiveData.take(Of String)(0))
        Finally
            gate.stop()
            terminate(node)
        End Try
    End Sub

    ''' <summary>
    ''' A second source's message reaches the gate while the first source's value is still being
    ''' written to the destination: a small receive window there keeps that write going.
    ''' </summary>
    <Fact>
    Public Sub aGateRelaysTwoSourcesAtOnce()
        Dim dest As New Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, freePort())
        dest.Server.ReceiveBufferSize = 4096
        dest.Start()
        Dim gate As New tcpTalkGate()
        gate.destaddress = host
        gate.destport = CStr(CType(dest.LocalEndpoint, System.Net.IPEndPoint).Port)
        Dim gatePort As Integer = freePort()
        Check.True(gate.start(gatePort))
        Dim source As Func(Of Integer, Boolean) = Function(size As Integer)
                                                      Dim talk As New tcpTalk()
                                                      talk.host = host
                                                      talk.port = gatePort
                                                      talk.holdtime = 30000
                                                      ' New Byte(size - 1) {} makes size zero bytes.
                                                      talk.sendData.insert(New bytes(New Byte(size - 1) {}))
                                                      Return talk.talk() AndAlso talk.receiveData.take(Of String)(0) = "suc"
                                                  End Function
        Dim answer As Func(Of Net.Sockets.TcpClient, Task(Of Long)) =
            Function(relay As Net.Sockets.TcpClient) Task.Run(Function()
                                                                  Dim got As nettransData = Nothing
                                                                  Dim reply As New nettransData()
                                                                  reply.insert("suc")
                                                                  ' Returns the size of the relayed value once suc has
                                                                  ' been sent back, or -1 if receiving or sending
                                                                  ' fails within its time.
                                                                  If tcpTransBase.tcpTransBase.receive(relay, got, 30000) AndAlso tcpTransBase.tcpTransBase.send(relay, reply, 5000) Then
                                                                      Return got.take(0).size
                                                                  End If
                                                                  Return -1L
                                                              End Function)
        Try
            ' 4 * 1024 * 1024 = 4194304 bytes. That is far more than the 4096-byte receive buffer,
            ' so the gate's write stays open.
            Dim first As Task(Of Boolean) = Task.Run(Function() source(4 * 1024 * 1024))
            ' The first relay connection is accepted but not read yet, which keeps the gate's
            ' write to it blocked.
            Dim firstRelay As Net.Sockets.TcpClient = dest.AcceptTcpClient()
            Threading.Thread.Sleep(1000)
            Dim second As Task(Of Boolean) = Task.Run(Function() source(1))
            Dim secondRelay As Task(Of Net.Sockets.TcpClient) = dest.AcceptTcpClientAsync()
            ' a source whose talk shares the first one's timer thread is relayed after it.
            secondRelay.Wait(5000)
            ' The first relay is answered before the second's Result is needed, so the test passes
            ' whether the second source was relayed at once or after the first.
            Dim firstSize As Task(Of Long) = answer(firstRelay)
            Check.Equal(1L, answer(secondRelay.Result).Result)
            Check.True(second.Result)
            Check.Equal(4L * 1024 * 1024, firstSize.Result)
            Check.True(first.Result)
        Finally
            gate.stop()
            dest.Stop()
        End Try
    End Sub

    Private Class lineHandle
        Inherits udpHandle
        ''' <summary>
        ''' The local and remote ports go to the base constructor, with host as the remote address.
        ''' </summary>
        Public Sub New(ByVal localport As Integer, ByVal remoteport As Integer)
            MyBase.New(localport, programs.host, remoteport)
        End Sub
        Protected Overrides Function localport() As Integer
            Return 0
        End Function
        Protected Overrides Function remoteaddress() As String
            Return programs.host
        End Function
        Protected Overrides Function remoteport() As Integer
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Reads at most 100 bytes on a task and returns Nothing if none arrive within ms, so a lost
    ''' datagram fails the check instead of hanging it.
    ''' </summary>
    Private Shared Function readWithin(ByVal s As IO.Stream, ByVal ms As Integer) As String
        Dim t As Task(Of String) = Task.Run(Function()
                                                 Dim b(99) As Byte
                                                 Return System.Text.Encoding.ASCII.GetString(b, 0, s.Read(b, 0, b.Length))
                                             End Function)
        If t.Wait(ms) Then
            Return t.Result
        End If
        Return Nothing
    End Function

    <Fact>
    Public Sub udpCarriesDatagramsToTheDestination()
        Dim pa As Integer = freePort(), pb As Integer = freePort(), pc As Integer = freePort()
        Dim a As New lineHandle(pa, pb)
        Dim b As New lineHandle(pb, pa)
        a.writer.WriteLine("hello")
        Dim line As Task(Of String) = Task.Run(Function() b.reader.ReadLine())
        Check.True(line.Wait(5000))
        Check.Equal("hello", line.Result)

        Dim px As Integer = freePort(), py As Integer = freePort(), pz As Integer = freePort()
        Dim x As New udpstream(px, host, py)
        Dim y As New udpstream(py, host, px)
        Dim z As New udpstream(pz, host, py)
        ' Only offset 2, count 3 is sent, so y receives abc.
        x.Write(System.Text.Encoding.ASCII.GetBytes("--abc"), 2, 3)
        Check.Equal("abc", readWithin(y, 5000))
        ' z also sends to y's port. y's reply then reaches z rather than its configured px, so y
        ' answers the last sender.
        z.Write(System.Text.Encoding.ASCII.GetBytes("zzz"), 0, 3)
        Check.Equal("zzz", readWithin(y, 5000))
        y.Write(System.Text.Encoding.ASCII.GetBytes("back"), 0, 4)
        Check.Equal("back", readWithin(z, 5000))
    End Sub

    <Fact>
    Public Sub poolHandsOutEverySlot()
        ' Two slots: a third getfree fails until one is released, and the freed index is handed
        ' out again.
        Dim p As New pool(Of Object)(2)
        Dim i1, i2, i3 As Long
        Dim o As Object = Nothing
        Check.True(p.getfree(i1, o))
        Check.True(p.getfree(i2, o))
        Check.False(p.getfree(i3, o))
        Check.True(p.release(i1))
        Check.True(p.getfree(i3, o))
        Check.Equal(i1, i3)
    End Sub
End Class
