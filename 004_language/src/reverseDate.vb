''' <summary>
''' A date that sorts backwards: the later date is the smaller one.
''' </summary>
Public Class reverseDate
    Implements IComparable
    Public data As Date
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Return DirectCast(obj, reverseDate).data.CompareTo(data)
    End Function
    Public Sub New(ByVal i As Date)
        data = i
    End Sub
    Public Shared Widening Operator CType(ByVal i As Date) As reverseDate
        Return New reverseDate(i)
    End Operator
    Public Shared Widening Operator CType(ByVal i As reverseDate) As Date
        Return i.data
    End Operator
End Class
