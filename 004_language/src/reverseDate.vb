''' <summary>
''' An adjustableDate that sorts backwards: the later date is the smaller one.
''' </summary>
Public Class reverseDate
    Inherits std.adjustableDate
    Implements IComparable
    Public Shadows Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Return DirectCast(obj, reverseDate).data.CompareTo(data)
    End Function
    Public Sub New(ByVal i As Date)
        MyBase.New(i)
    End Sub
    Public Shared Widening Operator CType(ByVal i As Date) As reverseDate
        Return New reverseDate(i)
    End Operator
End Class
