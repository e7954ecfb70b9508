''' <summary>
''' Unit tests for the program's container types: map, set, vector, queue and setqueue. Each test
''' fills a container, changes it with insert, erase, set or pop, then checks sizes, lookups and
''' drained contents against values traced by hand. The walk helper turns a map into its key=value
''' strings in iteration order, so a map and its clone can be compared entry by entry.
''' </summary>
Public Class stdTest
    ''' <summary>
    ''' Dereferences with unary + and advances with += 1 until end(), so the list follows the map's
    ''' own iteration order.
    ''' </summary>
    Private Shared Function walk(ByVal m As map(Of String, Integer)) As List(Of String)
        Dim r As New List(Of String)()
        Dim it As map(Of String, Integer).iterator = m.begin()
        While it <> m.end()
            r.Add((+it).first + "=" + CStr((+it).second))
            it += 1
        End While
        Return r
    End Function

    <Fact>
    Public Sub mapInsertFindEraseIterateAndClone()
        Dim m As New map(Of String, Integer)()
        For i As Integer = 0 To 19
            m.insert("k" + CStr(i), i)
        Next
        ' Indexer assignment on an existing key overwrites the value, so the size stays 20.
        m("k3") = 33
        Check.Equal(20L, m.size())
        Check.Equal(33, m("k3"))
        Check.True(m.find("k7") <> m.end())
        Check.True(m.erase("k7"))
        Check.False(m.erase("k7"))
        Check.True(m.find("k7") = m.end())
        Dim all As List(Of String) = walk(m)
        Check.Equal(19, all.Count)
        Check.Equal(19, all.Distinct().Count())
        Check.Contains("k3=33", all)
        Dim it As map(Of String, Integer).iterator = m.find("k5")
        Check.True(m.erase(it))
        Check.Equal(18L, m.size())
        Dim c As map(Of String, Integer) = CType(m.Clone(), map(Of String, Integer))
        Check.Equal(walk(m), walk(c))
    End Sub

    <Fact>
    Public Sub setHoldsEachKeyOnceAndIndexes()
        Dim s As New [set](Of String)()
        For Each k As String In {"b", "a", "c", "a"}
            s.insert(k)
        Next
        Check.Equal(3L, s.size())
        Dim seen As New List(Of String)()
        For i As Integer = 0 To 2
            seen.Add(s(i))
        Next
        Check.Equal({"a", "b", "c"}, seen.OrderBy(Function(x) x).ToArray())
    End Sub

    <Fact>
    Public Sub vectorPushEraseAndFind()
        Dim v As New vector(Of Integer)()
        For i As Integer = 1 To 10
            v.push_back(i)
        Next
        ' Erases positions 2 up to but not including 5, which hold the values 3, 4 and 5. That
        ' leaves 1,2,6,7,8,9,10: size 7, with 6 at index 2.
        Check.True(v.erase(2, 5))
        Check.Equal(7L, v.size())
        Check.Equal(6, v(2))
        Check.Equal(-1, v.find(3))
        Check.Equal(0, v.find(1))
        Check.True(v.set(1, 42))
        Check.Equal(42, v(1))
    End Sub

    <Fact>
    Public Sub queueAndSetqueueKeepOrder()
        Dim q As New std.queue(Of Integer)()
        For i As Integer = 1 To 6
            q.push(i)
        Next
        q.pop()
        ' After the pop the queue holds 2..6; erase(1,3) drops positions 1 and 2 (values 3 and 4),
        ' leaving 2,5,6.
        Check.True(q.erase(1, 3))
        Dim rest As New List(Of Integer)()
        While Not q.empty()
            rest.Add(q.front())
            q.pop()
        End While
        Check.Equal({2, 5, 6}, rest.ToArray())
        q.push(7)
        q.push(8)
        ' Only two items remain, so the range 5..6 lies past the end and erase returns False.
        Check.False(q.erase(5, 6))
        Check.Equal(2, q.size())
        Dim sq As New setqueue(Of String)()
        For Each k As String In {"x", "y", "x", "z"}
            sq.push(k)
        Next
        Check.Equal(3, CInt(sq.size()))
        Check.Equal("x", sq.front())
        sq.pop()
        ' The duplicate x was ignored on push. Once pop removes x, it can be pushed again and goes
        ' to the back.
        sq.push("x")
        Check.Equal("y", sq.front())
        Check.Equal("x", sq.back())
    End Sub
End Class
