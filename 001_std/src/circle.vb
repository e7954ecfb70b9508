''' <summary>
''' A ring buffer: items go in at the back and come out at the front.
''' </summary>
Public Class circle(Of T)
    Public Const defaultCapacity As Int64 = 1024
    Private _data() As T
    Private _start As Int64
    Private _size As Int64

    Public Sub New(Optional ByVal capacity As Int64 = defaultCapacity)
        ReDim _data(Math.Max(capacity, 1) - 1)
        clear()
    End Sub

    Public Sub clear()
        _start = 0
        _size = 0
    End Sub

    Public Function empty() As Boolean
        Return _size = 0
    End Function

    Private Sub grow(ByVal need As Int64)
        Dim n As Int64 = _data.Length
        While n < need
            n *= 2
        End While
        Dim d(n - 1) As T
        For i As Int64 = 0 To _size - 1
            d(i) = _data((_start + i) Mod _data.Length)
        Next
        _data = d
        _start = 0
    End Sub

    ''' <summary>
    ''' Appends len items of vs from start (len -1: to its end). When they do not fit, grow True
    ''' makes room, False takes none of them and returns False.
    ''' </summary>
    Public Function push_back(ByVal vs() As T, ByVal start As Int64, ByVal len As Int64, ByVal grow As Boolean) As Boolean
        If vs Is Nothing Then
            Return False
        End If
        If len < 0 Then
            len = vs.Length - start
        End If
        If start < 0 OrElse len < 0 OrElse start + len > vs.Length Then
            Return False
        End If
        If _size + len > _data.Length Then
            If Not grow Then
                Return False
            End If
            Me.grow(_size + len)
        End If
        For i As Int64 = 0 To len - 1
            _data((_start + _size) Mod _data.Length) = vs(start + i)
            _size += 1
        Next
        Return True
    End Function

    Public Function push_back(ByVal v As T, ByVal grow As Boolean) As Boolean
        Return push_back(New T() {v}, 0, 1, grow)
    End Function

    ''' <summary>
    ''' Takes len items from the front (len -1: all of them) into d from start, leaving d exactly
    ''' start + len long, as its callers make a String of all of it. With fewer items held, all
    ''' True takes none and returns False, False takes what there is.
    ''' </summary>
    Public Function pop_front(ByRef d() As T, ByVal start As Int64, ByVal len As Int64, ByVal all As Boolean) As Boolean
        If len < 0 OrElse len > _size Then
            If all AndAlso len > _size Then
                Return False
            End If
            len = _size
        End If
        If start < 0 Then
            Return False
        End If
        If d Is Nothing OrElse d.Length <> start + len Then
            ReDim Preserve d(start + len - 1)
        End If
        For i As Int64 = 0 To len - 1
            d(start + i) = _data(_start)
            _data(_start) = Nothing
            _start = (_start + 1) Mod _data.Length
            _size -= 1
        Next
        Return True
    End Function
End Class
