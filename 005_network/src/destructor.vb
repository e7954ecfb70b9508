' Runs a background thread that forces garbage collections at an interval that adapts to memory
' use. start creates the thread only when none is recorded, and stop aborts the thread, joins it
' and clears the record.
Imports System.Environment


Public Module destructor

    ''' <summary>
    ''' 60000 shifted left by 4 is 960000 ms; minDestructTime is 60000 shifted right by 3, which is
    ''' 7500 ms.
    ''' </summary>
    Public Const maxDestructTime As UInt64 = defaultDestructTime << 4

    Public Const minDestructTime As UInt64 = defaultDestructTime >> 3

    Public Const defaultDestructTime As UInt64 = 60000UL

    Public Const defaultFullCollectRound As Int32 = 16


    Public destructTime As UInt64 = defaultDestructTime

    Public fullCollectRound As Int32 = defaultFullCollectRound

    Friend destructThread As System.Threading.Thread = Nothing


    Public Sub destruct()

        GC.Collect()
    End Sub


    Friend Sub destructCaller()

        On Error GoTo L0

        Dim i As Int32 = 0
        While True
            ' The interval shrinks as the working set grows. Starting from 60000, a working set
            ' over half of memory gives 15000, then 3750, which is clamped to 7500; a working set
            ' under 1/64 of memory doubles the interval each round, up to 960000.
            If WorkingSet >= totalPhysicalMemory >> 1 Then
                destructTime >>= 2
            ElseIf WorkingSet >= totalPhysicalMemory >> 2 Then
                destructTime >>= 1
            ElseIf WorkingSet < totalPhysicalMemory >> 6 Then
                destructTime <<= 1
            End If

            If destructTime < minDestructTime Then
                destructTime = minDestructTime
            ElseIf destructTime > maxDestructTime Then
                destructTime = maxDestructTime
            End If

            i += 1
            ' Every fullCollectRound-th round, 16 by default, does a full collection; the other
            ' rounds collect up to half the highest generation.
            If i >= fullCollectRound Then
                i = 0
                GC.Collect()
            Else
                GC.Collect(GC.MaxGeneration >> 1)
            End If

            Call sleep(CInt(destructTime))
        End While

' Any error ends the loop. Clearing destructThread lets start create a new thread.
L0:

        destructThread = Nothing
        _errorHandle.raiseError("destructThread ended.", errorHandle.errorType.warning, ChrW(0), False, 0)
    End Sub


    Public Sub start()

        If destructThread Is Nothing Then
            destructThread = New Threading.Thread(AddressOf destructCaller)
            destructThread.Start()
        End If
    End Sub

    Public Sub [stop]()

        On Error Resume Next

        If destructThread IsNot Nothing Then
            If destructThread.IsAlive Then
                destructThread.Abort()
                destructThread.Join()
            End If

            destructThread = Nothing
        End If
    End Sub
End Module
