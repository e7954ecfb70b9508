''' <summary>
''' A vector that is also taken from the front.
''' </summary>
Public Class deque(Of valueType)
    Inherits vector(Of valueType)
    Implements ICloneable

    Public Function pop_front() As Boolean
        Return MyBase.erase(0)
    End Function

    Public Shadows Function Clone() As Object Implements ICloneable.Clone
        Dim r As New deque(Of valueType)()
        r.push_back(CType(Me, vector(Of valueType)))
        Return r
    End Function
End Class
