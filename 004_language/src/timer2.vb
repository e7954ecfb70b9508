' Runs registered callbacks on one background thread, each at its own interval in milliseconds.
' The thread sleeps for the greatest common divisor of all intervals, less the time the round
' took. `addcall` wraps one of four delegate shapes in a `callType`, stores it and starts the
' thread on first use, returning a Guid as its handle. `removecall` only queues that Guid. Each
' round first removes queued calls under the `removequeue` lock, then runs the calls that are due,
' so a removed call may still run once more.
Imports std

Public Class timer2
    Private thread As Threading.Thread = Nothing
    Private interval As Int64 = 0

    Public defaultSleepTime As Int64 = 8
    Private removequeue As setqueue(Of Guid) = Nothing

    Public Delegate Sub timer2Tick()
    Public Delegate Sub timer2TickWithTime(ByVal tick As Int64)
    Public Delegate Sub timer2TickWithObject(ByRef obj As Object)
    Public Delegate Sub timer2TickWithTimeObject(ByVal tick As Int64, ByRef obj As Object)

    ''check thread are running, if unsafe, abort
    Public Sub [stop]()
        ' A stopped thread cannot be started again, and `addcall` starts it only while Unstarted,
        ' so calls added after this never run.
        If thread IsNot Nothing AndAlso thread.IsAlive Then
            thread.Abort()
            thread.Join()
        End If
    End Sub

    Private calls As vector(Of callType) = Nothing

    ''' <summary>
    ''' Only one of the four delegate fields is set per call. `interval` and `lastcall` are in
    ''' milliseconds.
    ''' </summary>
    Private Class callType
        Public tick As timer2Tick = Nothing
        Public tickWithObject As timer2TickWithObject = Nothing
        Public tickWithTime As timer2TickWithTime = Nothing
        Public tickWithTimeObject As timer2TickWithTimeObject = Nothing
        Public obj As Object = Nothing

        Public interval As UInt64 = 0

        ''lastcall value means the time stamp of last call.
        Public lastcall As Int64 = 0

        ''' <summary>
        ''' The handle that `removecall` and `getGuidIndex` use to find this call.
        ''' </summary>
        Public guid As System.Guid = System.Guid.NewGuid   ''初始化函数，默认建立一个唯一的Guid

        Public Sub New()

        End Sub
    End Class

    Private Function addcall(ByVal [call] As callType) As Guid
        ' Backdating by one interval makes the call due on the next round. Example: now 10000 and
        ' interval 500 give lastcall 9500, and 10000 − 9500 = 500 ≥ 500.
        [call].lastcall = _time.ticksToMilliseconds(Now.Ticks) - [call].interval
        SyncLock calls
            calls.push_back([call])
        End SyncLock

        SyncLock thread
            ' `interval` starts at 0. Example: gcd(0, 300) = 300, and then adding 200 gives
            ' gcd(300, 200) = 100, so 100-ms rounds meet both schedules. Removing a call does not
            ' raise it again.
            interval = gcd(interval, CLng([call].interval))

            If thread.ThreadState = Threading.ThreadState.Unstarted Then
                thread.Start()
            End If
        End SyncLock

        Return [call].guid
    End Function

    ''' <summary>
    ''' `tickIndex` says which delegate field the untyped `tickfunc` goes into. A null delegate is
    ''' reported and returns `Guid.Empty` without registering anything.
    ''' </summary>
    Private Function addcall(ByVal tickfunc As [Delegate], ByVal interval As UInt64, ByRef obj As Object, ByVal tickIndex As Integer) As Guid

        If tickfunc Is Nothing Then
            _errorHandle.raiseError("cannot addcall to a non-existing invoke delegate.", errorHandle.errorType.notice)
            Return Guid.Empty
        End If

        If _debug.isdebugmode() Then _errorHandle.raiseError("timer2 will addcall to method " & getInvokeMethodName(tickfunc) & " with interval " & _
            Convert.ToString(interval), errorHandle.errorType.debug)

        Dim [call] As callType = Nothing
        [call] = New callType

        Select Case tickIndex
            Case 1 : [call].tick = CType(tickfunc, timer2Tick)
            Case 2 : [call].tickWithTime = CType(tickfunc, timer2TickWithTime)
            Case 3 : [call].tickWithObject = CType(tickfunc, timer2TickWithObject)
            Case 4 : [call].tickWithTimeObject = CType(tickfunc, timer2TickWithTimeObject)
            Case Else : _debug.assert(False, "should not have other tick index.")
        End Select

        [call].interval = interval
        ' Each call keeps its own obj reference. The ByRef in the object delegates lets a callback
        ' replace `c.obj` for the next tick.
        [call].obj = obj
        Return Me.addcall([call])
    End Function

    Public Function addcall(ByVal tickfunc As timer2Tick, ByVal interval As UInt64) As Guid
        Dim obj As Object = Nothing
        Return addcall(tickfunc, interval, obj, 1)
    End Function

    Public Function addcall(ByVal tickfunc As timer2TickWithTime, ByVal interval As UInt64) As Guid
        Dim obj As Object = Nothing
        Return addcall(tickfunc, interval, obj, 2)
    End Function


    Public Function addcall(ByVal tickfunc As timer2TickWithObject, ByVal interval As UInt64, ByRef obj As Object) As Guid
        Return addcall(tickfunc, interval, obj, 3)
    End Function


    Public Function addcall(ByVal tickfunc As timer2TickWithTimeObject, ByVal interval As UInt64, ByRef obj As Object) As Guid
        Return addcall(tickfunc, interval, obj, 4)
    End Function


    Public Function availableGuid(ByVal guid As Guid) As Boolean
        Return getGuidIndex(guid) <> -1
    End Function

    ''' <summary>
    ''' The lookup is linear over all calls and holds the calls lock.
    ''' </summary>
    Public Function getGuidIndex(ByVal guid As Guid) As Int64
        SyncLock calls
            Return getGuidIndexImpl(guid)
        End SyncLock
    End Function

    ''' <summary>
    ''' The caller must hold the calls lock. When nothing matches, the loop leaves index equal to
    ''' size, which maps to -1.
    ''' </summary>
    Private Function getGuidIndexImpl(ByVal guid As Guid) As Int64
        Dim index As Int64
        For index = 0 To calls.size - 1
            If calls.at(index).guid = guid Then
                Exit For
            End If
        Next

        Return ifoper(Of Long)(index < calls.size, index, -1)
    End Function

    ''' <summary>
    ''' The Guid is checked now, but the call is taken out only at the start of the next round.
    ''' Returns False for a Guid that is not registered.
    ''' </summary>
    Public Function removecall(ByVal guid As Guid) As Boolean

        Dim avail As Boolean = False

        avail = availableGuid(guid)
        If avail = True Then
            SyncLock removequeue
                removequeue.push(guid)
            End SyncLock
        End If

        Return avail
    End Function

    ''' <summary>
    ''' Example: interval 100 and a 30 ms round sleep 70 ms. When a round overruns so that ms is
    ''' negative, or ms is too large for an Integer, the thread sleeps `defaultSleepTime` instead.
    ''' </summary>
    Private Sub workthread()
        Dim ms As Int64
        While True

            ms = _time.ticksToMilliseconds(Now.Ticks)
            eachround()
            ms = interval - (_time.ticksToMilliseconds(Now.Ticks()) - ms)

            sleep(CInt(ifoper(Of Long)(ms >= 0 AndAlso ms <= maxInt32, ms, defaultSleepTime)))
        End While
    End Sub

    ''' <summary>
    ''' The delegate fields are tried in a fixed order, and the first one set is called. `lastcall`
    ''' becomes the time taken before the callback ran, so a slow callback does not push its next
    ''' due time later.
    ''' </summary>
    Private Sub startcall(ByVal c As callType, ByVal callms As Int64, ByVal e As Timers.ElapsedEventArgs)
        If (callms - c.lastcall) >= c.interval Then
            If c.tick IsNot Nothing Then
                c.tick()
            ElseIf c.tickWithObject IsNot Nothing Then
                c.tickWithObject(c.obj)
            ElseIf c.tickWithTime IsNot Nothing Then
                c.tickWithTime(callms)
            ElseIf c.tickWithTimeObject IsNot Nothing Then
                c.tickWithTimeObject(callms, c.obj)
            Else
                _debug.assert(False, "should not have a call with no invoke available.")
            End If
            c.lastcall = callms
        End If
    End Sub

    Private Sub startcall(ByVal c As callType)
        startcall(c, _time.ticksToMilliseconds(Now.Ticks), Nothing)
    End Sub

    ''' <summary>
    ''' Uses the event's signal time rather than the current time as the call moment.
    ''' </summary>
    Private Sub startcall(ByVal c As callType, ByVal e As Timers.ElapsedEventArgs)
        startcall(c, _time.ticksToMilliseconds(e.SignalTime.Ticks), e)
    End Sub

    Private Sub eachround()
        _debug.assert(calls IsNot Nothing, "should not have a timer.Elapsed event before added any call.")

        ''check all calls in calls queue, if pass it's interval from past call time, then execute the call.
        Dim i As Int64
        Dim removeGuid As Guid

        ''step 1, remove removeable calls.
        ''if not remove calls first, if unsuccess in add operations, then when we removed the call, it will always unsuccess.
        SyncLock removequeue
            ' The `removequeue` lock is held through the whole removal. `getGuidIndex` and the
            ' erase each take the calls lock inside it, the same order that `removecall` never
            ' reverses.
            While Not removequeue.empty
                ''remove guid from calls.
                removeGuid = removequeue.front
                removequeue.pop()

                i = getGuidIndex(removeGuid)

                ''should not have an invalid guid in removequeue.
                _debug.assert(i <> -1, "caught an invalid guid to remove, i = npos, guid = " & Convert.ToString(removeGuid))

                SyncLock calls
                    _debug.assert(calls.erase(i), "caught an invalid guid to remove, calls.erase(j) returns false.")
                End SyncLock
            End While
        End SyncLock

        ''step 2: execute valid calls ( pass interval )
        i = 0
        ' The size is re-read on each pass, so calls added during this round may run in it. Each
        ' call is taken under the calls lock that addcall holds, and run outside it.
        Dim c As callType = Nothing
        While i < calls.size
            SyncLock calls
                c = calls.at(i)
            End SyncLock
            startcall(c)
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' The thread is created unstarted. The first `addcall` starts it, since `eachround` needs
    ''' calls to exist.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        calls = New vector(Of callType)
        thread = New Threading.Thread(New Threading.ThreadStart(AddressOf workthread))
        removequeue = New setqueue(Of Guid)
    End Sub

End Class
