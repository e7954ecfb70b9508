Imports client = storoomc.storclient.storclient

''' <summary>
''' Starts one node for a whole test class, on a free port and in a fresh folder. Field initializers
''' run before the constructor body, so port and folder are set before startNode uses them.
''' </summary>
Public Class nodeFixture
    Implements IDisposable
    Public ReadOnly port As Integer = freePort()
    Public ReadOnly folder As String = newFolder()
    Public node As Process

    Public Sub New()
        node = startNode(port, folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposal asserts that the node ends with exit code 0, not just that it stops.
        Check.Equal(0, terminate(node))
    End Sub
End Class

''' <summary>
''' All tests here share one running node, so each test uses its own key prefix (wr-, sk-, del-,
''' st-) to keep its keys apart from the others.
''' </summary>
Public Class stornodeTest
    Implements IClassFixture(Of nodeFixture)
    Private ReadOnly port As Integer

    Public Sub New(ByVal f As nodeFixture)
        port = f.port
    End Sub

    ''' <summary>
    ''' Asserts that the read succeeded before decoding, so a failed read stops the test at this
    ''' point.
    ''' </summary>
    Private Function readText(ByVal key As String) As String
        Dim b As bytes = Nothing
        Check.Equal(returnValue.success, client.read(host, port, key, b))
        Return text(b)
    End Function

    <Fact>
    Public Sub writeThenReadBackTwoKeys()
        Check.Equal(returnValue.success, client.write(host, port, "wr-a", text("alpha")))
        Check.Equal(returnValue.success, client.write(host, port, "wr-b", text("beta")))
        Check.Equal("alpha", readText("wr-a"))
        Check.Equal("beta", readText("wr-b"))
    End Sub

    <Fact>
    Public Sub secondWriteAppendsAndModifyReplaces()
        Check.Equal(returnValue.success, client.write(host, port, "wr-twice", text("one")))
        Check.Equal(returnValue.success, client.write(host, port, "wr-twice", text("two")))
        ' A second write to the same key appends, and the order of the two parts is not fixed, so
        ' either concatenation is accepted.
        Check.Contains(readText("wr-twice"), {"onetwo", "twoone"})
        Check.Equal(returnValue.success, client.modify(host, port, "wr-twice", text("three")))
        Check.Equal("three", readText("wr-twice"))
        ' modify on a key that does not exist yet creates it rather than failing.
        Check.Equal(returnValue.success, client.modify(host, port, "md-new", text("made")))
        Check.Equal("made", readText("md-new"))
    End Sub

    <Fact>
    Public Sub seekListAndSizeof()
        Check.Equal(returnValue.success, client.write(host, port, "sk-here", text("12345")))
        Check.Equal(returnValue.success, client.seek(host, port, "sk-here"))
        Check.Equal(returnValue.fail, client.seek(host, port, "sk-missing"))
        Dim keys As vector(Of String) = Nothing
        Check.Equal(returnValue.success, client.list(host, port, keys))
        ' Other tests write to the same node, so the list is only checked for containing this key,
        ' not for its exact size.
        Check.NotEqual(-1, keys.find("sk-here"))
        Dim size As ULong
        Check.Equal(returnValue.success, client.sizeof(host, port, "sk-here", size))
        ' Five bytes, from the five characters of "12345".
        Check.Equal(5UL, size)
    End Sub

    <Fact>
    Public Sub deletedKeyCannotBeRead()
        Check.Equal(returnValue.success, client.write(host, port, "del-me", text("x")))
        Check.Equal(returnValue.success, client.delete(host, port, "del-me"))
        Dim b As bytes = Nothing
        Check.Equal(returnValue.fail, client.read(host, port, "del-me", b))
        ' For a missing key, tryread with 3 tries also returns fail rather than overtime.
        Check.Equal(returnValue.fail, client.tryread(host, port, 3, "del-me", b))
        Check.Equal(returnValue.fail, client.delete(host, port, "del-me"))
    End Sub

    <Fact>
    Public Sub sizesAndStates()
        Check.Equal(returnValue.success, client.write(host, port, "st-a", text("abc")))
        Dim vsz, cap, all, unhealthy As ULong
        Check.Equal(returnValue.success, client.valuesize(host, port, vsz))
        ' Other tests' values share the node, so the value size is only bounded below by the 3
        ' bytes of "abc".
        Check.True(vsz >= 3UL)
        Check.Equal(returnValue.success, client.capacity(host, port, cap))
        Check.True(cap > vsz)
        ' With st-a stored and capacity above the value size, the node must report neither full
        ' nor empty.
        Check.Equal(returnValue.fail, client.full(host, port))
        Check.Equal(returnValue.fail, client.empty(host, port))
        Check.Equal(returnValue.success, client.status(host, port, all, unhealthy))
        Check.True(all >= 1UL)
        Check.Equal(0UL, unhealthy)
        Check.Equal(returnValue.success, client.health(host, port))
    End Sub

    <Fact>
    Public Sub anUnknownCommandGetsUnk()
        ' Talks to the node directly over TCP with a single unknown word, and expects "unk" as the
        ' first item of the reply.
        Dim talk As New tcpTalk()
        talk.host = host
        talk.port = port
        talk.sendData.insert("xyz")
        Check.True(talk.talk())
        Check.Equal("unk", talk.receiveData.take(Of String)(0))
    End Sub

    <Fact>
    Public Sub aTryCallToNobodyGivesUpWithOvertime()
        Dim b As bytes = Nothing
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Nothing listens on a fresh free port, so all 3 tries fail and the result is overtime,
        ' not fail.
        Check.Equal(returnValue.overtime, client.tryread(host, freePort(), 3, "k", b, 500, 500))
        ' Upper bound: 3 tries times 2 times 500 ms, plus 2000 ms of slack, is 5000 ms. Lower
        ' bound: 3 times 500 ms is 1500 ms.
        Check.True(sw.ElapsedMilliseconds < 3 * 2 * 500 + 2000)
        Check.True(sw.ElapsedMilliseconds >= 3 * 500)
    End Sub

End Class

''' <summary>
''' Each test here starts and ends its own node, because close, retire or a restart would disturb a
''' shared one.
''' </summary>
Public Class stornodeLifeTest
    <Fact>
    Public Sub closeThenOpenServesTheSameValues()
        Dim port As Integer = freePort()
        Dim node As Process = startNode(port)
        Try
            For Each k As String In {"oc1", "oc2", "oc3"}
                Check.Equal(returnValue.success, client.write(host, port, k, text(k + "v")))
            Next
            ' close followed by open must keep all three values readable and the node must still
            ' accept new writes.
            Check.Equal(returnValue.success, client.close(host, port))
            Check.Equal(returnValue.success, client.open(host, port))
            Dim b As bytes = Nothing
            For Each k As String In {"oc1", "oc2", "oc3"}
                Check.Equal(returnValue.success, client.read(host, port, k, b))
                Check.Equal(k + "v", text(b))
            Next
            Check.Equal(returnValue.success, client.write(host, port, "oc-after", text("back")))
        Finally
            Check.Equal(0, terminate(node))
        End Try
    End Sub

    <Fact>
    Public Sub aSliceEmptiedBeforeCloseIsOpenedAgain()
        Dim port As Integer = freePort()
        Dim node As Process = startNode(port)
        Try
            ' One slice a key: the second write to a node of one slice adds a slice.
            Check.Equal(returnValue.success, client.write(host, port, "fruit", text("apple")))
            Check.Equal(returnValue.success, client.write(host, port, "color", text("red")))
            ' Deleting color leaves the second slice empty before close. The later write of color
            ' after open checks that this slice works again.
            Check.Equal(returnValue.success, client.delete(host, port, "color"))
            Check.Equal(returnValue.success, client.close(host, port))
            Check.Equal(returnValue.success, client.open(host, port))
            Dim b As bytes = Nothing
            Check.Equal(returnValue.success, client.read(host, port, "fruit", b))
            Check.Equal("apple", text(b))
            Check.Equal(returnValue.success, client.write(host, port, "color", text("green")))
        Finally
            Check.Equal(0, terminate(node))
        End Try
    End Sub

    <Fact>
    Public Sub retireEmptiesTheNode()
        Dim port As Integer = freePort()
        Dim node As Process = startNode(port)
        Try
            Check.Equal(returnValue.success, client.write(host, port, "r1", text("v")))
            Check.Equal(returnValue.success, client.retire(host, port))
            ' After retire the node reports empty and no longer finds the key written before it.
            Check.Equal(returnValue.success, client.empty(host, port))
            Check.Equal(returnValue.fail, client.seek(host, port, "r1"))
        Finally
            terminate(node)
        End Try
    End Sub

    <Fact>
    Public Sub valuesSurviveARestartAndACutRecordIsDropped()
        Dim port As Integer = freePort()
        Dim folder As String = newFolder()
        Dim node As Process = startNode(port, folder)
        Check.Equal(returnValue.success, client.write(host, port, "keep1", text("first")))
        Check.Equal(returnValue.success, client.write(host, port, "keep2", text("second")))
        ' The node must exit cleanly before its data files are changed on disk, so the restart
        ' below reads the files as edited.
        Check.Equal(0, terminate(node))
        For Each f As String In IO.Directory.GetFiles(IO.Path.Combine(folder, "data"))
            ' BinaryWriter writes the string with a length prefix, the ULong as 8 bytes, then 3
            ' raw bytes. This adds a cut record after the valid ones in each data file.
            Using w As New IO.BinaryWriter(New IO.FileStream(f, IO.FileMode.Append))
                w.Write("ghost")
                w.Write(100UL)
                w.Write(New Byte() {1, 2, 3})
            End Using
        Next
        node = startNode(port, folder)
        Try
            Dim b As bytes = Nothing
            Check.Equal(returnValue.success, client.read(host, port, "keep1", b))
            Check.Equal("first", text(b))
            Check.Equal(returnValue.success, client.read(host, port, "keep2", b))
            Check.Equal("second", text(b))
            ' Both earlier values survive the restart, and the appended record does not show up as
            ' a key.
            Check.Equal(returnValue.fail, client.seek(host, port, "ghost"))
        Finally
            terminate(node)
        End Try
    End Sub

    <Fact>
    Public Sub missingConfigIsLoggedAndEndsTheProgram()
        Dim folder As String = newFolder()
        ' Starts the node with no config, so it is expected to exit on its own within 30 s.
        Dim node As Process = start("stornode", folder, Nothing)
        Check.True(node.WaitForExit(30000))
        Dim out As String = IO.File.ReadAllText(IO.Path.Combine(folder, "out.txt"))
        Check.Contains("failed to open configfile", out)
        ' The failure must be reported as a logged message in both the output and the log, with no
        ' exception text in the output.
        Check.DoesNotContain("Exception", out)
        Check.Contains("failed to open configfile", logText(folder))
    End Sub
End Class
