' Wraps a Date so it can serve as a point in time or as a span: plus and minus work on raw ticks,
' implicit conversions go both ways with Date, and ordering compares the wrapped values.
Imports System.ComponentModel

''' <summary>
''' date with adjust-able timespan meaning
''' </summary>
    <defaultProperty("data")> Public Class adjustableDate
        Implements IComparable
        Public data As Date
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim compareWith As Date = DirectCast(obj, adjustableDate).data
            Return data.CompareTo(compareWith)
        End Function
        Public Sub New(ByVal i As Date)
            data = i
        End Sub
        Public Sub New()
            ' The parameterless form captures the current local time.
            data = Now()
        End Sub
        Public Shared Widening Operator CType(ByVal i As Date) As adjustableDate
            Return New adjustableDate(i)
        End Operator
        Public Shared Widening Operator CType(ByVal i As adjustableDate) As Date
            Return i.data
        End Operator
        Public Shared Operator +(ByVal left As adjustableDate, ByVal right As adjustableDate) As adjustableDate
            ' Raw ticks are summed, so a span kept as ticks from zero shifts the other operand;
            ' results outside the Date range make the Date constructor throw.
            Return New Date(left.data.Ticks + right.data.Ticks)
        End Operator
        Public Shared Operator -(ByVal left As adjustableDate, ByVal right As adjustableDate) As adjustableDate
            Return New Date(left.data.Ticks - right.data.Ticks)
        End Operator
    End Class
