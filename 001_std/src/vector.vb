''' <summary>
''' Generic growable array that keeps its elements in `_data` and counts the used ones in `_size`,
''' so capacity and length differ. Inserts and setters store copies made by `_clone.copy`, while
''' getters hand back the stored element itself. Capacity grows by doubling on appends and halves on
''' pops. `reverse` trims the buffer to exactly `_size` slots, and `dataSeries`, `freeMemory` and
''' the array conversion build on that or on `fill`. The constructors call `clear`, which must run
''' before anything else so `_data` is never Nothing.
''' </summary>
Public Class vector(Of valueType)
	Implements ICloneable

	Protected Friend initialSize As Long = 4
	Protected Friend _data() As valueType
	Protected Friend _size As Long
	Protected Friend Function full() As Boolean
		' The assert only runs in debug mode and guards the rule that `_size` never passes the
		' buffer length.
		If _debug.isdebugmode() Then _debug.assert(_size <= _data.Length, "_size > _data.length() in std.vector")
		Return _size = _data.Length
	End Function
	Public Function availableIndex(ByVal index As Long) As Boolean
		If index >= 0 And index < _size Then
			Return True
		Else
			Return False
		End If
	End Function
	Public Function find(ByVal k As valueType) As Integer
		' This is a linear scan using `Object.Equals`, so Nothing matches Nothing. If the loop
		' finishes without a hit, `rev` ends at `_size` and is turned into -1.
		Dim rev As Integer = Nothing

		For rev = 0 To _size - 1
			If [Object].Equals(k, _data(rev)) Then
				Exit For
			End If
		Next rev

		If rev = _size Then
			rev = -1L
		End If
		Return rev
	End Function
	Public Sub fill(ByRef dest As valueType())
		Dim i As Long
		' `dest` is replaced only when it is Nothing or too short. A longer array keeps its
		' entries past `_size` unchanged.
		If dest Is Nothing OrElse dest.Length < _size Then
			ReDim dest(_size - 1)
		End If
		For i = 0L To _size - 1
			Call _clone.copy(dest(i), _data(i))
		Next i
	End Sub
	Public Function empty() As Boolean
		Return _size = 0
	End Function
	Protected Overridable Function push_back_nofullcheck(ByVal value As valueType) As Boolean
		Call _clone.copy(_data(_size), value)
		_size += 1
		Return True
	End Function
	Public Function push_back(ByVal vs() As valueType, Optional ByVal start As Long = 0L, Optional ByVal size As Long = -1L) As Boolean
		Dim i As Long
		If Not vs Is Nothing Then
			' A size of -1 means everything from `start` to the end of `vs`. A fresh buffer gets
			' twice the count: for 3 items that is 6 slots. Otherwise the buffer grows to twice
			' the combined length, since shift binds looser than addition. With 4 held and 3
			' added, that gives 14 slots.
			If size = -1L Then
				size = vs.Length - start
			End If
			If size > 0 Then
				If _data.Length = 0 Then
					ReDim _data(((size << 1) - 1L))
				ElseIf _data.Length - _size < vs.Length Then
					ReDim Preserve _data(((_size + size << 1) - 1L))
				End If
				For i = start To start + size - 1L
					If Not push_back_nofullcheck(vs(i)) Then
						Return False
					End If
				Next
				Return True
			ElseIf size = 0 Then
				Return True
			End If
		End If
		Return False
	End Function
	Public Function push_back(ByVal vs As vector(Of valueType)) As Boolean
		If Not vs Is Nothing Then
			Return push_back(vs.dataSeries)
		Else
			Return False
		End If
	End Function
	Public Function push_back(ByVal value As valueType) As Boolean
		If Me.full Then
			' An empty buffer gets `initialSize`+1 slots (5 for the default 4), and a full one
			' doubles, so 8 becomes 16.
			If _data.Length = 0 Then
				ReDim _data(initialSize)
			Else
				ReDim Preserve _data(((_data.Length << 1) - 1L))
			End If
		End If
		Return push_back_nofullcheck(value)
	End Function
	Public Function pop_back() As Boolean
		If Not empty Then
			_size -= 1
			' The buffer halves once the count falls to half its length or below. With 8 slots,
			' popping from 5 to 4 shrinks it to 4.
			If _size <= (_data.Length >> 1) Then
				ReDim Preserve _data(((_data.Length >> 1) - 1L))
			End If
			Return True
		End If
		Return False
	End Function
	Public Property front As valueType
		Get
			If Not Me.empty() Then
				Return _data(0)
			Else
				Return Nothing
			End If
		End Get
		Set(ByVal value As valueType)
			If Not Me.empty() Then
				Call _clone.copy(_data(0), value)
			End If
		End Set
	End Property
	Public Property back As valueType
		Get
			If Not Me.empty() Then
				Return _data(_size - 1L)
			Else
				Return Nothing
			End If
		End Get
		Set(ByVal value As valueType)
			If Not Me.empty() Then
				Call _clone.copy(_data(_size - 1L), value)
			End If
		End Set
	End Property
	Public Function insert(ByVal value As valueType) As Boolean
		Return push_back(value)
	End Function

	Protected Friend Sub clear(ByVal zeroSize As Boolean)

		' With `True` the buffer becomes zero-length. Otherwise an absent or empty buffer gets
		' `initialSize` slots, and an existing one keeps its capacity while its used slots are
		' cleared.
		If zeroSize Then
			_data = Nothing
			ReDim _data(-1L)
		ElseIf _data Is Nothing OrElse _data.Length = 0 Then
			ReDim _data(initialSize - 1L)
		Else
			base.memclr(_data, 0, _size)
		End If
		_size = 0
	End Sub
	Public Sub clear()
		clear(False)
	End Sub

	Public Function dataSeries() As valueType()
		reverse()
		Return _data
	End Function
	Public Function [erase](ByVal start As Long, ByVal [end] As Long) As Boolean
		If availableIndex(start) AndAlso start < [end] Then
			' When `end` reaches past the last element, everything from `start` on is cleared.
			' Otherwise, for size 5 and erase(1,3), the two tail items move down, slots 3 and 4
			' are cleared, and the size becomes 3.
			If [end] >= _size Then
				base.memclr(_data, start, _size - start)
				_size = start
			Else
				base.memmove(_data, start, _data, [end], _size - [end])
				base.memclr(_data, _size - [end] + start, [end] - start)
				_size -= [end] - start
			End If
			Return True
		End If
		Return False
	End Function
	Public Function [erase](ByVal index As Long) As Boolean
		Return [erase](index, index + 1L)
	End Function

	Default Public Property at(ByVal index As Long) As valueType
		Get
			Dim rev As valueType = Nothing
			' `take` yields Nothing for an index outside 0 to `_size`-1, so reading out of range
			' gives Nothing rather than an error.
			take(index, rev)
			Return rev
		End Get
		Set(ByVal value As valueType)
			Me.set(index, value)
		End Set
	End Property

	Public Property data(ByVal index As Long) As valueType
		Get
			Return Me(index)
		End Get
		Set(ByVal value As valueType)
			Me(index) = value
		End Set

	End Property

	Public Function take(ByVal index As Long, ByRef value As valueType) As Boolean
		On Error Resume Next
		If availableIndex(index) Then
			value = _data(index)
			Return True
		End If
		value = Nothing
		Return False
	End Function
	Protected Function setNoCopy(ByVal index As Long, ByRef value As valueType) As Boolean
		If availableIndex(index) Then
			_data(index) = value
			Return True
		End If
	End Function
	Public Function [set](ByVal index As Long, ByVal value As valueType) As Boolean
		Dim rev As valueType = Nothing
		' The value is copied before it is stored. An index out of range stores nothing.
		Call _clone.copy(rev, value)
		Return setNoCopy(index, rev)
	End Function

	Public Sub New()
		clear()
	End Sub
	Public Sub New(ByVal initialSize As Long)
		Me.initialSize = initialSize
		clear()
	End Sub

	Public Sub reverse()
		ReDim Preserve _data(_size - 1L)
	End Sub
	Public Sub freeMemory()
		reverse()
	End Sub
	Public Function size() As Long
		Return _size
	End Function
	Public Function Clone() As Object Implements ICloneable.Clone
		Dim i As Long
		Dim rev As New vector(Of valueType)()
		rev._size = _size
		' The new vector's default buffer is replaced by one holding exactly `_size` slots of
		' copies.
		ReDim rev._data(_size - 1L)
		For i = 0 To _size - 1L
			Call _clone.copy(rev._data(i), _data(i))
		Next i
		Return rev
	End Function

	Public Delegate Function ToStringMethod(ByVal v As valueType) As String
	Protected Friend Function emptyToString(ByVal v As valueType) As String
		Return v.ToString()
	End Function
	Public Overloads Function ToString(ByVal f As ToStringMethod, Optional ByVal seperator As String = vbTab) As String
		' Elements are joined with the separator between them and none after the last. An empty
		' vector returns Nothing.
		Dim rev As String = Nothing
		Dim i As Long
		For i = 0 To size() - 1
			rev += f(Me(i))
			If i < size() - 1 Then
				rev += seperator
			End If
		Next i
		Return rev
	End Function
	Public Overloads Function ToString(Optional ByVal seperator As String = vbTab) As String
		Return ToString(AddressOf emptyToString, seperator)
	End Function
	Public Property capacity() As Long
		Get
			Return _data.Length
		End Get
		Set(ByVal value As Long)
			' The setter only ever grows the buffer. Smaller values are ignored.
			If value > _data.Length Then
				If _data.Length = 0 Then
					ReDim _data(value - 1L)
				Else
					ReDim Preserve _data(value - 1L)
				End If
			End If
		End Set
	End Property

	Public Shared Widening Operator CType(ByVal this As vector(Of valueType)) As valueType()
		Dim rev() As valueType = Nothing
		this.fill(rev)
		Return rev
	End Operator
	Public Shared Widening Operator CType(ByVal this() As valueType) As vector(Of valueType)
		Dim rev As vector(Of valueType) = Nothing
		rev = New vector(Of valueType)()
		If Not rev.push_back(this, 0L) Then
			_errorHandle.raiseError("cannot insert all elements in valueType array, memory limited?", errorHandle.errorType.exclamation, ChrW(0), False, 0)
		End If
		Return rev
	End Operator
End Class
