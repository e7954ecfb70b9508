''' memblock util class
Public Class memblock(Of valueT As iComparable)
    Implements ICloneable, IComparable

    ''' <summary>
    ''' An empty array, not Nothing, after clear(), so size is 0 and the + operators can append to
    ''' it.
    ''' </summary>
    Public data() As valueT

    ''' <summary>
    ''' True for 0 &lt;= index &lt; size; every indexed read and write goes through it.
    ''' </summary>
    Public Function availableIndex(ByVal index As Int64) As Boolean
        Return (index >= 0) And (index < size)
    End Function

    Public Property size() As Int64
        Get
            If data Is Nothing Then
                Return 0
            End If
            Return data.LongLength
        End Get
        Set(ByVal value As Int64)
            If data.Length = 0 OrElse value = 0 Then
                ' A new length of 0 gives ReDim data(-1), an empty array; otherwise Preserve keeps
                ' the first value elements.
                ReDim data(value - 1)
            Else
                ReDim Preserve data(value - 1)
            End If
        End Set
    End Property

    Public Sub New()
        clear()
    End Sub

    Public Sub New(ByVal value As memblock(Of valueT))
        copy(value)
    End Sub

    Public Sub New(ByVal value() As valueT)
        copy(value)
    End Sub

    Public Sub New(ByVal value() As valueT, ByVal index As Int64, ByVal length As Int64)
        copy(value, index, length)
    End Sub

    ''' <summary>
    ''' Moves len elements starting at index to the front, then shrinks. E.g. size 10 and cut(3):
    ''' elements 3..9 move to 0..6 and size becomes 7.
    ''' </summary>
    Public Sub cut(ByVal index As Int64, Optional ByVal len As Int64 = -1)
        If len = -1 Then
            len = size - index
        End If

        Array.Copy(data, index, data, 0, len)
        size = len
    End Sub

    Public Sub copy(ByVal value() As valueT, ByVal index As Int64, ByVal length As Int64)
        If value Is Nothing Then
            Return
        End If

        If _debug.isdebugmode = True Then
            _debug.assert(index + length <= value.Length, "value() does not have enough size, ignore copy function.")
        End If

        ' Replaces data with a new array, so the block never shares storage with value; elements
        ' are assigned, not cloned.
        ReDim data(length - 1)
        Array.Copy(value, index, data, 0, length)
    End Sub

    Public Sub copy(ByVal value() As valueT)
        If value Is Nothing Then
            Return
        End If

        copy(value, 0, value.LongLength)
    End Sub

    Public Sub copy(ByVal value As memblock(Of valueT))
        If value Is Nothing Then
            Return
        End If

        copy(value.data)
    End Sub

    Public Sub clear()
        data = Nothing
        ReDim data(-1)
    End Sub

    ''' <summary>
    ''' Appends to left in place and returns that same object, so a + b also changes a; a Nothing
    ''' right returns left unchanged.
    ''' </summary>
    Public Shared Operator +(ByVal left As memblock(Of valueT), ByVal right As memblock(Of valueT)) As memblock(Of valueT)
        If right Is Nothing Then
            Return left
        End If
        Return left + right.data
    End Operator

    Public Shared Operator +(ByVal left As memblock(Of valueT), ByVal right() As valueT) As memblock(Of valueT)
        If left Is Nothing OrElse right Is Nothing Then
            Return left
        End If
        Dim oldlen As Int64 = left.data.LongLength
        ReDim Preserve left.data(left.data.Length + right.Length - 1)
        Array.Copy(right, 0, left.data, oldlen, right.LongLength)

        Return left
    End Operator

    Public Shared Operator +(ByVal left As memblock(Of valueT), ByVal right As valueT) As memblock(Of valueT)
        ' A single element is wrapped in a one-element array and appended.
        Return left + {right}
    End Operator

    ''' <summary>
    ''' Out-of-range reads return the default of valueT, and out-of-range writes are ignored.
    ''' </summary>
    Default Public Property at(ByVal index As Int64) As valueT
        Get
            If availableIndex(index) = True Then
                Return data(index)
            End If

            Return Nothing
        End Get
        Set(ByVal value As valueT)
            If availableIndex(index) = True Then
                data(index) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overridable so a derived block can return its own type from Clone.
    ''' </summary>
    Protected Friend Overridable Function CloneImpl() As Object
        Return New memblock(Of valueT)(Me)
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return CloneImpl()
    End Function

    ''' <summary>
    ''' Compares element by element; the first unequal pair decides. If one block is a prefix of the
    ''' other, the length difference decides, e.g. {1,2} vs {1,2,3} gives -1.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Int32 Implements IComparable.CompareTo
        Dim i As Int64 = 0
        Dim other As memblock(Of valueT) = Nothing

        other = obj
        Dim minLength As Int64 = base.min(size, other.size)
        For i = 0 To minLength - 1
            If Me(i).CompareTo(other(i)) <> 0 Then
                Exit For
            End If
        Next
        If i < minLength Then
            Return Me(i).CompareTo(other(i))
        End If
        Return size - other.size
    End Function
End Class
