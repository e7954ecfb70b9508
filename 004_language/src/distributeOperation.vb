''' <summary>
''' Runs one work item per thread and then gathers their results into a single return value. Callers
''' use the public distrOperation overloads. These build infocount() info objects through a creation
''' delegate and call initialInfo on each one. The private overload then gives each info its own
''' thread, in rotated order from a random index. The calling thread polls the done flags, calls
''' finishOperation exactly once per completed info to merge into rtn, and stops when all are done
''' or when holdtime (in milliseconds) has passed. Threads still running at timeout are not stopped,
''' and the call returns False.
''' </summary>
Public MustInherit Class distributeOperation
    ''' <summary>
    ''' In milliseconds, so the default wait is 24 seconds. A negative holdtime waits until every
    ''' info is done.
    ''' </summary>
    Public Const defaultHoldTime As Long = 24000
    ''' <summary>
    ''' Per-worker state. done is set by the worker thread. finished is set by the polling thread
    ''' once that info's result has been merged.
    ''' </summary>
    Protected Class distrInfo(Of argType, returnType)
        Public caller As distributeOperation = Nothing
        Public done As Boolean = False
        Public result As Boolean = False
        Public finished As Boolean = False
        ''' <summary>
        ''' Hook order: initialInfo once at creation, then canwork and operationImpl on the worker
        ''' thread, then finishOperation on the polling thread. Each default returns True.
        ''' </summary>
        Public Overridable Function initialInfo(ByVal index As Integer, ByVal arg As argType) As Boolean
            Return True
        End Function
        Public Overridable Function canwork() As Boolean
            Return True
        End Function
        Public Overridable Function operationImpl() As Boolean
            Return True
        End Function
        Public Overridable Function finishOperation(ByRef rtn As returnType) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Records the owning operation first, so subclasses that override only the two-argument
        ''' form can still reach caller.
        ''' </summary>
        Public Overridable Function initialInfo(ByVal index As Integer, ByVal arg As argType, ByVal inputCaller As distributeOperation) As Boolean
            caller = inputCaller
            Return Me.initialInfo(index, arg)
        End Function
    End Class

    ''' <summary>
    ''' The default of 0 builds no infos, so distrOperation returns True at once without starting a
    ''' thread.
    ''' </summary>
    Protected Overridable Function infocount() As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Milliseconds slept for each not-yet-done info during one polling pass.
    ''' </summary>
    Public defaultSleepTime As Integer = 64
    ''' <summary>
    ''' Thread entry point. done is set even when canwork fails, so the poller counts a refused item
    ''' as complete with result False.
    ''' </summary>
    Protected Sub distrImpl(Of t As distrInfo(Of argType, returnType), argType, returnType)(ByVal obj As Object)
        Dim info_ As distrInfo(Of argType, returnType) = obj
        If info_ IsNot Nothing Then
            If info_.canwork Then
                info_.result = info_.operationImpl
            Else
                info_.result = False
                raiseError("info [" + GetType(t).FullName + "] cannot work when distrImpl.", errorHandle.errorType.debug, ChrW(0), False, 0)
            End If
        Else
            raiseError("info is nothing when distrImpl.", errorHandle.errorType.debug, ChrW(0), False, 0)
        End If
        info_.done = True
    End Sub
    Private Function distrOperation(Of infoType As distrInfo(Of argType, returnType), argType, returnType)(ByVal infos As std.vector(Of infoType), ByRef rtn As returnType, Optional ByVal holdtime As Long = defaultHoldTime) As Boolean
        _debug.assert(infos IsNot Nothing, "infos is nothing before distrOperation.")
        If infos.size > 0 Then
            Dim start As Long = ticksToMilliseconds(Now.Ticks)
            ' The loop starts at randomstart and wraps at infos.size, so every info gets exactly
            ' one thread whatever the start.
            Dim randomstart As Integer = rnd(0, infos.size, True, True)
            Dim i As Integer = randomstart
            Do
                ' Flags are cleared before the thread starts, so state left from an earlier run
                ' cannot count as done.
                infos(i).done = False
                infos(i).result = False
                infos(i).finished = False
                Dim td As Threading.Thread = Nothing
                td = New Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf Me.distrImpl(Of infoType, argType, returnType)))
                td.Start(infos(i))
                i += 1
                If i = infos.size Then
                    i = 0
                End If
            Loop While i <> randomstart
            ' Each pass recounts i as the number of infos not yet done. The pass sleeps once per
            ' pending info, so three pending infos cost 3 × 64 ms.
            Do
                i = infos.size
                For j As Integer = 0 To infos.size - 1
                    If infos(j).done Then
                        i -= 1
                        If Not infos(j).finished Then
                            ' Merging runs only on this thread, one info at a time, so
                            ' finishOperation implementations never race on rtn.
                            If Not infos(j).finishOperation(rtn) Then
                                raiseError("finishOperation(infos(" + Convert.ToString(j) + ")) returns false.", errorHandle.errorType.debug, ChrW(0), False, 0)
                            End If
                            infos(j).finished = True
                        End If
                    Else
                        sleep(defaultSleepTime)
                    End If
                Next
                ' Example: with three infos and one still running after 24000 ms, i is 1. The loop
                ' exits and the call returns False, with rtn holding the merges from the other
                ' two.
                If i <> 0 Then
                    If holdtime < 0 Then
                        Continue Do
                    End If
                    If ticksToMilliseconds(Now.Ticks) - start < holdtime Then
                        Continue Do
                    End If
                End If
                Exit Do
            Loop
            Return i = 0
        Else
            Return True
        End If
    End Function
    Protected Delegate Function createInfoDelegate(Of infoType As distrInfo(Of argType, returnType), argType, returnType)() As infoType
    Protected Overridable Function createInfo(Of infoType As distrInfo(Of argType, returnType), argType, returnType)() As infoType
        Return alloc(Of infoType)()
    End Function
    ''' <summary>
    ''' An info whose initialInfo fails is reported but is still added and run.
    ''' </summary>
    Protected Overridable Function distrOperation(Of infoType As distrInfo(Of argType, returnType), argType, returnType)(ByVal arg As argType, ByRef rtn As returnType, ByVal createInfo As createInfoDelegate(Of infoType, argType, returnType), ByVal infocount As Integer, Optional ByVal holdtime As Long = defaultHoldTime) As Boolean
        Dim infos As std.vector(Of infoType) = Nothing
        infos = New std.vector(Of infoType)
        For i As Integer = 0 To infocount - 1
            Dim t As infoType = Nothing
            t = createInfo()
            If Not t.initialInfo(i, arg, Me) Then
                raiseError("cannot initialize info, index = " + Convert.ToString(i), errorHandle.errorType.debug, ChrW(0), False, 0)
            End If
            infos.push_back(t)
        Next
        Return distrOperation(Of infoType, argType, returnType)(infos, rtn, holdtime)
    End Function
    ''' <summary>
    ''' Uses the overridable createInfo and infocount() of this instance.
    ''' </summary>
    Protected Overridable Function distrOperation(Of infoType As distrInfo(Of argType, returnType), argType, returnType)(ByVal arg As argType, ByRef rtn As returnType, Optional ByVal holdtime As Long = defaultHoldTime) As Boolean
        Return distrOperation(Of infoType, argType, returnType)(arg, rtn, AddressOf Me.createInfo(Of infoType, argType, returnType), holdtime)
    End Function
    Protected Overridable Function distrOperation(Of infoType As distrInfo(Of argType, returnType), argType, returnType)(ByVal arg As argType, ByRef rtn As returnType, ByVal createInfo As createInfoDelegate(Of infoType, argType, returnType), Optional ByVal holdtime As Long = defaultHoldTime) As Boolean
        Return distrOperation(Of infoType, argType, returnType)(arg, rtn, createInfo, infocount(), holdtime)
    End Function
End Class
