Public Class queue(Of valueT)
    Implements ICloneable
    Public data As deque(Of valueT)
    Public Sub clear()
        ' Creates the deque on first use; the constructor relies on this to initialise data.
        If Me.data Is Nothing Then
            data = New deque(Of valueT)
        Else
            data.clear()
        End If
    End Sub
    Public Function empty() As Boolean
        Return Me.data.empty
    End Function
    Public Function size() As Integer
        Return data.size
    End Function
    Public Function front() As valueT
        Return data(0)
    End Function
    Public Function back() As valueT
        ' The last element is at index size - 1.
        Return data(data.size - 1)
    End Function

    Public Sub push(ByVal dataNew As valueT)
        data.push_back(dataNew)
    End Sub
    Public Sub pop()
        data.pop_front()
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Clone = New queue(Of valueT)
        With DirectCast(Clone, queue(Of valueT))
            copy(.data, Me.data)
        End With
    End Function

    ''' <summary>
    ''' legacy  interface
    ''' </summary>
    Sub New()
        clear()
    End Sub
    ''' <summary>
    ''' legacy interface
    ''' </summary>
    ''' <param name="start">[start
    ''' </param>
    ''' <param name="end">end)
    ''' </param>
    Function [erase](ByVal start As Int32, ByVal [end] As Int32) As Boolean
        ' Each erase moves the next item down to start. Stops at the first erase that fails.
        While start < [end] AndAlso data.erase(start)
            [end] -= 1
        End While
        ' True when every index in [start, end) was handled; start = end erases nothing and
        ' returns True, start > end returns False.
        Return start = [end]
    End Function
    ''' <summary>
    ''' legacy interface
    ''' </summary>
    Function [erase](ByVal start As Int32) As Boolean
        ' Single-element form of the range [start, start + 1).
        Return [erase](start, start + 1)
    End Function
End Class
