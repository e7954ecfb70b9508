''' <summary>
''' Spreads periodic callbacks over a pool of timer2 instances held in the shared timers vector.
''' Each addcall overload without an index picks a random pool slot and forwards to the matching
''' indexed overload. That overload hands the delegate to the timer2 in that slot and returns the
''' Guid it produces. removecall later scans the pool for the timer that holds the Guid. The module
''' constructor sizes the pool through threadCount, and unittest runs addcall and removecall from
''' several threads at once.
''' </summary>
Public Module timer3
    ''' <summary>
    ''' Kept equal to timers.size because the threadCount setter adds one to it for each timer2 it
    ''' pushes, which is why stop can loop over timers.size while the other methods use threadCount.
    ''' </summary>
    Private _threadCount As Int64 = 0
    ''' <summary>
    ''' Created in Sub New before threadCount is first set, since the setter appends to it.
    ''' </summary>
    Private timers As std.vector(Of timer2) = Nothing

    ''' <summary>
    ''' Stops each pooled timer in turn; nothing is removed from the vector, so the pool keeps all
    ''' its timers.
    ''' </summary>
    Public Sub [stop]()
        Dim i As Int64

        For i = 0 To timers.size - 1
            timers(i).[stop]()
        Next
    End Sub

#Region "addcall"
    Public Function addcall(ByVal tickfunc As timer2.timer2Tick, ByVal interval As ULong) As Guid
        Dim m As Int64

        ' The random slot goes to the indexed overload, whose range check turns any slot outside 0
        ' to threadCount - 1 into Guid.Empty.
        m = rnd(0, threadCount, True, False)
        Return addcall(tickfunc, interval, m)
    End Function

    Public Function addcall(ByVal tickfunc As timer2.timer2TickWithTime, ByVal interval As ULong) As Guid
        Dim m As Int64

        m = rnd(0, threadCount, True, False)
        Return addcall(tickfunc, interval, m)
    End Function

    Public Function addcall(ByVal tickfunc As timer2.timer2TickWithObject, ByVal interval As ULong, ByRef obj As Object) As Guid
        Dim m As Int64

        m = rnd(0, threadCount, True, False)
        Return addcall(tickfunc, interval, obj, m)
    End Function

    Public Function addcall(ByVal tickfunc As timer2.timer2TickWithTimeObject, ByVal interval As ULong, ByRef obj As Object) As Guid
        Dim m As Int64

        m = rnd(0, threadCount, True, False)
        Return addcall(tickfunc, interval, obj, m)
    End Function

    Public Function addcall(ByVal tickfunc As timer2.timer2Tick, ByVal interval As ULong, ByVal index As Int64) As Guid
        ' An index outside 0 to threadCount - 1 registers nothing and yields Guid.Empty; with 32
        ' timers, index 32 or -1 both give Guid.Empty.
        If index < 0 OrElse index >= threadCount Then
            Return Guid.Empty
        End If

        Return timers(index).addcall(tickfunc, interval)
    End Function

    Public Function addcall(ByVal tickfunc As timer2.timer2TickWithTime, ByVal interval As ULong, ByVal index As Int64) As Guid
        If index < 0 OrElse index >= threadCount Then
            Return Guid.Empty
        End If

        Return timers(index).addcall(tickfunc, interval)
    End Function

    Public Function addcall(ByVal tickfunc As timer2.timer2TickWithObject, ByVal interval As ULong, ByRef obj As Object, ByVal index As Int64) As Guid
        If index < 0 OrElse index >= threadCount Then
            Return Guid.Empty
        End If

        Return timers(index).addcall(tickfunc, interval, obj)
    End Function

    Public Function addcall(ByVal tickfunc As timer2.timer2TickWithTimeObject, ByVal interval As ULong, ByRef obj As Object, ByVal index As Int64) As Guid
        If index < 0 OrElse index >= threadCount Then
            Return Guid.Empty
        End If

        Return timers(index).addcall(tickfunc, interval, obj)
    End Function
#End Region

    ''' <summary>
    ''' Finds the first timer whose availableGuid reports the Guid, removes the call there and
    ''' checks the result with _debug.assert. The return relies on the loop counter: Exit For leaves
    ''' i at the matching slot, below threadCount, while a full pass ends with i equal to
    ''' threadCount. With 32 timers, a Guid found at slot 5 gives True and an unknown Guid gives
    ''' False.
    ''' </summary>
    Public Function removecall(ByVal guid As Guid) As Boolean
        Dim i As Int64

        For i = 0 To (threadCount - 1)
            If timers(i).availableGuid(guid) Then
                _debug.assert(timers(i).removecall(guid), _
                        "cannot remove call with guid " + Convert.ToString(guid))

                Exit For
            End If
        Next

        Return (i < threadCount)
    End Function

    ''' <summary>
    ''' Setting only grows the pool: each missing timer2 is created and appended, and a value at or
    ''' below the current count changes nothing, so timers are never dropped.
    ''' </summary>
    Public Property threadCount() As Int64
        Get
            Return _threadCount
        End Get

        Set(ByVal value As Int64)
            While _threadCount < value
                timers.push_back(New timer2)

                _threadCount += 1
            End While
        End Set
    End Property

    Sub New()
        timers = New std.vector(Of timer2)
        ' One processor gives a pool of 4; otherwise the pool holds eight timers per processor,
        ' since shifting left by 3 multiplies by 8, so 4 processors give 32.
        threadCount = ifoper(Environment.ProcessorCount < 2, 4L, Convert.ToInt64(Environment.ProcessorCount) << 3)
    End Sub

    ''' <summary>
    ''' Reference box for a Guid, so a callback can read the Guid that addcall returns only after
    ''' the registration it was handed.
    ''' </summary>
    Private Class guidwrapper
        Public guid As Guid = Guid.Empty
    End Class

    ''' <summary>
    ''' A guidwrapper argument makes the callback remove its own registration: after a random sleep
    ''' it polls every 16 ms until the adding thread has stored the Guid, then calls removecall and
    ''' pauses on failure. Any other argument is treated as a counter and incremented.
    ''' </summary>
    Private Sub unittestCallback(ByRef obj As Object)
        If TypeOf obj Is guidwrapper Then
            Dim guidw As guidwrapper = Nothing
            guidw = convertor.convertor.cast(Of guidwrapper)(obj, True)

            sleep(rnd(0, 1000, True, False))
            While guidw.guid = Guid.Empty
                sleep(16)
            End While

            If Not removecall(guidw.guid) Then
                raiseError("caught an invalid removecall in callback, guid = " + Convert.ToString(guidw.guid), errorHandle.errorType.critical, ChrW(0), False, 0)
                pause(True)
            Else
                raiseError("remove call in callback " + Convert.ToString(guidw.guid), errorHandle.errorType.information, ChrW(0), False, 0)
            End If
        Else
            sleep(rnd(0, 16, True, False))
            obj += 1
        End If
    End Sub

    Private Sub unittestThread()
        Dim callCounter As Int64
        Dim counter As Int64
        Dim guidw As guidwrapper
        Dim guid As Guid

        counter = 0
        ' Runs 1001 rounds, counter 0 through 1000. A draw below 3 registers a self-removing call
        ' with interval 10000. Otherwise it adds a call with interval 64, sleeps in 64 ms steps
        ' until callCounter reaches a random bound, and removes the call from this thread.
        Do While counter <= 1000
            If rnd(0, 10, True, False) < 3 Then
                guidw = New guidwrapper

                guidw.guid = addcall(AddressOf unittestCallback, 10000, guidw)
                raiseError("add call as guidwrapper " + Convert.ToString(guidw.guid), errorHandle.errorType.information, ChrW(0), False, 0)
            Else
                guid = Guid.Empty

                guid = addcall(AddressOf unittestCallback, 64, callCounter)
                raiseError("add call " + Convert.ToString(guid), errorHandle.errorType.information, ChrW(0), False, 0)
                ' The bound is drawn afresh on every check of the While condition.
                While callCounter < rnd(0, 10, True, False)
                    sleep(64)
                End While
                If Not removecall(guid) Then
                    raiseError("caught an invalid removecall, guid = " + Convert.ToString(guid), errorHandle.errorType.critical, ChrW(0), False, 0)
                    pause(True)
                Else
                    raiseError("remove call " + Convert.ToString(guid), errorHandle.errorType.information, ChrW(0), False, 0)
                End If
            End If

            counter += 1
        Loop
    End Sub

    Public Sub unittest()
        Dim counter As Int64
        ' Dim t(3) sets upper bound 3, giving the four slots the loop fills for counter 0 through
        ' 3.
        Dim t(3) As System.Threading.Thread

        counter = 0
        ' Starts four threads running unittestThread, so addcall and removecall run concurrently,
        ' and waits for all of them.
        Do While counter <= 3
            t(CInt(counter)) = New Threading.Thread(AddressOf unittestThread)
            t(CInt(counter)).Start()

            counter += 1
        Loop

        For Each thread As System.Threading.Thread In t
            thread.Join()
        Next
    End Sub
End Module
