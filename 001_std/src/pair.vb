''' <summary>
''' Holds two values that are compared lexicographically, first then second, and copies both through
''' copy when cloned; the make_pair module builds pairs without allocating their members first.
''' </summary>
Public Class pair(Of firstType, secondType)
    Implements IComparable, ICloneable

    Public first As firstType
    Public second As secondType
    ''' <summary>
    ''' not to alloc first and second value
    ''' </summary>
    Public Sub New(ByVal notAlloc As Boolean)
        ' Only True is meaningful here; callers then fill first and second themselves.
        _debug.assert(notAlloc, "should only call this when do not need to alloc first and second value.")
    End Sub
    Public Sub New()
        first = alloc(Of firstType)()
        second = alloc(Of secondType)()
    End Sub

    ''' <summary>
    ''' first value is the most significant.
    ''' </summary>
    Overridable Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim p1, p2 As IComparable
        
        With CType(obj, pair(Of firstType, secondType))
            p1 = CType(first, IComparable)
            p2 = CType(second, IComparable)

            ' Both members are cast to IComparable, so each type must implement it. Example: (1,
            ' "b") against (1, "a") ties on first, then returns the positive result of comparing
            ' "b" with "a".
            If p1.CompareTo(.first) = 0 Then

                Return p2.CompareTo(.second)

            Else

                Return p1.CompareTo(.first)

            End If
        End With
    End Function

    ''' <summary>
    ''' clone this object.
    ''' </summary>
    Overridable Function Clone() As Object Implements System.ICloneable.Clone
        Clone = New pair(Of firstType, secondType)
        With DirectCast(Clone, pair(Of firstType, secondType))
            copy(.first, Me.first)
            copy(.second, Me.second)
        End With
    End Function
End Class


Public Module pair
    Function make_pair(Of firstT, secondT)(ByVal first As firstT, ByVal second As secondT) As pair(Of firstT, secondT)
        ' Uses the non-allocating constructor because copy overwrites both members next.
        Dim i As New pair(Of firstT, secondT)(True)
        copy(i.first, first)
        copy(i.second, second)
        Return i
    End Function
End Module
