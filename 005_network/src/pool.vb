''' pool class
Public Class pool(Of t)
    Public Const defaultBuffCount As Int64 = 1024

    ''' <summary>
    ''' q holds the pooled instances and free holds a flag per slot with the same index; both arrays
    ''' always have the same length.
    ''' </summary>
    Protected q() As t
    Protected free() As Boolean
    Protected mutex As Threading.Mutex = Nothing

    ''' create instance. 
    ''' this function give a way to custom instance generate, override can change instance type.
    Protected Overridable Function create() As t
        Return alloc(Of t)()
    End Function

    ''' <summary>
    ''' Under the mutex, takes the first free slot and creates its instance on first use. If every
    ''' slot is taken, i ends at q.Length, so the result is False and index and inst are left
    ''' unchanged.
    ''' </summary>
    Public Function getfree(ByRef index As Int64, ByRef inst As t) As Boolean
        Dim i As Int64 = 0

        _debug.assert(mutex.WaitOne(), "cannot lock mutex when getfree")
        For i = 0 To q.Length - 1
            If free(i) = True Then
                If q(i) Is Nothing Then
                    q(i) = create()
                End If

                inst = q(i)
                index = i
                free(i) = False
                Exit For
            End If
        Next
        mutex.ReleaseMutex()

        Return i < q.Length
    End Function

    ''' <summary>
    ''' Only marks the slot free again, without the mutex; the instance stays in q and is handed out
    ''' again by getfree.
    ''' </summary>
    Public Function release(ByVal index As Int64) As Boolean
        If (index < q.Length) AndAlso (index >= 0) Then
            free(index) = True

            Return True
        End If

        Return False
    End Function

    Protected Sub initial(ByVal count As Int64)
        ' A negative count is replaced by 1024; a count of 0 gives a pool with no slots.
        If count < 0 Then
            count = defaultBuffCount
        End If
        ReDim q(count - 1)
        ReDim free(count - 1)

        memset(free, 0, count, True)
        mutex = New Threading.Mutex
    End Sub

    Public Sub New()
        initial(defaultBuffCount)
    End Sub

    Public Sub New(ByVal buffcount As Int64)
        initial(buffcount)
    End Sub
End Class
