' A fixed set of worker threads pulls job objects from one shared queue and passes each to the
' single delegate given to the constructor. Idle workers sleep `idletime` ms between polls. The
' constructor starts at least two workers, or one per processor. `start` with a count aborts the
' current workers before creating the new set, and `insertJob` may be called from any thread.
Imports System.Threading

Public Class threadpool
    Public Delegate Sub workthreadDelegate(ByVal obj As Object)

    Public idletime As Int64 = 64   ''64ms idle 时间.

    Public Sub insertJob(ByVal obj As Object)
        SyncLock queue
            queue.push(obj)
        End SyncLock
    End Sub

    Private queue As std.queue(Of Object) = Nothing

    Private threads As std.vector(Of Thread) = Nothing
    Private work As workthreadDelegate = Nothing

    Public Sub workthread()
        While True

            Dim obj As Object = Nothing
            Dim haveJob As Boolean = False

            ' The unlocked check only avoids taking the lock when the queue looks empty. It is
            ' repeated under the lock because another worker may take the last job in between.
            If Not (queue.empty) Then
                SyncLock queue
                    If Not (queue.empty) Then
                        haveJob = True
                        obj = queue.front
                        queue.pop()
                    End If
                End SyncLock
            End If

            If haveJob Then
                ' The job runs outside the queue lock, so other workers can take jobs while this
                ' one is busy.
                work(obj)
            Else
                sleep(CInt(idletime))
            End If


        End While
    End Sub

    Public _threadCount As Int64 = 0
    Public Property threadCount() As Int64
        Get
            Return _threadCount
        End Get
        Set(ByVal Value As Int64)
            Dim t As Thread = Nothing
            ' Only adds threads. Setting a smaller value leaves the existing workers and the count
            ' as they are.
            While _threadCount < Value
                t = New Thread(New Threading.ThreadStart(AddressOf workthread))
                t.Start()
                threads.push_back(t)
                _threadCount += 1
            End While
        End Set
    End Property

    Public Sub New(ByVal workthread As workthreadDelegate)
        _debug.assert(workthread IsNot Nothing, "cannot work without a workthreadDelegate.")

        queue = New std.queue(Of Object)
        threads = New std.vector(Of Thread)


        work = workthread

        start()
    End Sub

    Public Sub start(ByVal threadCount As Int64)
        [stop]()
        Me.threadCount = threadCount
    End Sub


    Public Sub start()
        ' Example: 1 processor gives 2 workers, 8 processors give 8.
        start(ifoper(Of Long)(Environment.ProcessorCount < 2, 2, Environment.ProcessorCount))
    End Sub

    ''' <summary>
    ''' Each worker is aborted and then joined, so none is still running when this returns. Jobs
    ''' left in the queue stay there for the next set of workers.
    ''' </summary>
    Public Sub [stop]()
        For i As Int64 = 0 To threadCount - 1
            threads.at(i).Abort()
            threads.at(i).Join()
        Next
        threads.clear()

        _threadCount = 0
    End Sub
End Class
