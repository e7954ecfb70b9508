''' <summary>
''' A vector that is also taken from the front.
''' </summary>
Public Class deque(Of valueType)
    Inherits vector(Of valueType)
    Implements ICloneable

    Public Function pop_front() As Boolean
        Return MyBase.erase(0)
    End Function

    ''' <summary>
    ''' Returns the erased item, Nothing when the index holds none.
    ''' </summary>
    Public Shadows Function [erase](ByVal index As Long) As valueType
        Dim r As valueType = Nothing
        If take(index, r) Then
            MyBase.erase(index)
        End If
        Return r
    End Function

    Public Shadows Function Clone() As Object Implements ICloneable.Clone
        Dim r As New deque(Of valueType)()
        r.push_back(CType(Me, vector(Of valueType)))
        Return r
    End Function
End Class
