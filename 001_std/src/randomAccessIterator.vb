''' <summary>
''' A pointer that steps through a container; the container's iterator says how one step goes.
''' </summary>
Public MustInherit Class randomAccessIterator(Of T)
    Inherits pointer(Of T)

    ''' <summary>
    ''' One step, backwards when prev is True; False once the step leaves the container.
    ''' </summary>
    Protected MustOverride Function traversal(ByVal prev As Boolean) As Boolean

    ''' <summary>
    ''' Steps a copy of this iterator; a negative count steps backwards.
    ''' </summary>
    Protected Function moved(ByVal steps As Int64) As randomAccessIterator(Of T)
        Dim r As randomAccessIterator(Of T) = CType(Clone(), randomAccessIterator(Of T))
        While steps <> 0 AndAlso r.traversal(steps < 0)
            steps -= Math.Sign(steps)
        End While
        Return r
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal that As pointer(Of T))
        MyBase.New(that)
    End Sub

    Public Sub New(ByVal that As T)
        MyBase.New(that)
    End Sub
End Class
