''' <summary>
''' set + queue, procrude implement
''' </summary>
Public Class setqueue(Of T As IComparable)
    Implements ICloneable
    ''' <summary>
    ''' queue keeps arrival order while set records membership; every push and pop updates both so
    ''' their sizes match.
    ''' </summary>
    Dim queue As queue(Of T) = Nothing
    Dim [set] As [set](Of T) = Nothing
    Sub clear()
        Me.queue.clear()
        Me.Set.clear()
    End Sub
    Function size()
        _debug.assert(Me.queue.size = Me.set.size, "queue does not coincide with set.")
        Return Me.queue.size
    End Function
    Function empty()
        _debug.assert(Me.queue.empty = Me.set.empty, "queue does not coincide with set.")
        Return Me.queue.empty
    End Function
    ''' <summary>
    ''' if the element is already in the queue, do nothing.
    ''' </summary>
    ''' <param name="v"></param>
    Sub push(ByVal v As T)

        ' Membership is checked in the set, so pushing a value that is already waiting is ignored;
        ' once popped, it can be pushed again.
        If Me.set.find(v) = Me.set.[end] Then
            Me.queue.push(v)
            Me.set.insert(v)
        Else
            'nop, do not enqueue that has already queued.
        End If


    End Sub
    Sub pop()
        ' Reads front before pop removes it, so the same element can then be erased from the set.
        Dim element As T = Me.queue.front

        Me.queue.pop()

        ' A false result from erase means the set lacked the element the queue held.
        _debug.assert(Me.set.erase(element), "queue does not coincide with set.")

    End Sub
    Function front() As T

        Return Me.queue.front

    End Function
    Function back() As T

        Return Me.queue.back

    End Function
    Sub New()
        Me.queue = New queue(Of T)
        Me.set = New [set](Of T)
    End Sub
    Public Function Clone() As Object Implements System.ICloneable.Clone

        Clone = New setqueue(Of T)
        With DirectCast(Clone, setqueue(Of T))
            copy(.queue, Me.queue)
            copy(.set, Me.set)
        End With
    End Function
End Class
