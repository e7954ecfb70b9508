' Orders rows, each a `vector(Of String)`, for `IComparer`-based sorting using a list of sort
' keys. Each key text such as "-n2" is parsed into a `factorDefine` with a direction, a method
' letter and a column index. `Compare` applies the keys in order until one gives a non-zero
' result, so later keys only break ties. `initial` must be called, directly or through the
' constructor, before `Compare` orders anything. Until then every pair compares as equal.
Imports System.Collections

Public Class vectorStringComparer
	Implements IComparer

	Protected Friend Class factorDefine
		Implements ICloneable
		Protected Friend columnIndex As Long
		Protected Friend ascend As Boolean 'True = ascending,False = descending
		Protected Friend sortMethod As Char
		Public Function Clone() As Object Implements ICloneable.Clone
			Dim rev As factorDefine = New factorDefine()
			rev.columnIndex = Me.columnIndex
			rev.ascend = Me.ascend
			rev.sortMethod = Me.sortMethod
			Return rev
		End Function
	End Class
	Protected Friend Class sortMethodDefine
		Protected Friend Const number As Char = "n"c
		Protected Friend Const [string] As Char = "s"c
		Protected Friend Const utf8 As Char = "u"c
	End Class
	Public Const typeSupport As String = "nsu"
	Protected Friend factors As vector(Of factorDefine)
	Protected Friend Function parseFactor(ByVal factor As String) As Boolean
		Dim anchor As Long
		Dim length As Long
		Dim rev As Boolean = True
		Dim item As New factorDefine()
		length = stringUtils.strlen(factor)
		If stringUtils.isemptystring(factor) Then
			rev = False
		Else
			anchor = 0
			' The key form is an optional sign, an optional method letter (n, s or u, any case),
			' then the column number. For example, "-N3" means descending numeric on column 3, and
			' "2" means ascending string on column 2.
			If factor(anchor) = "+"c Then
				item.ascend = True
				anchor += 1L
			ElseIf factor(anchor) = "-"c Then
				item.ascend = False
				anchor += 1L
			Else
				item.ascend = True
			End If
			If anchor < length Then
				Select Case Char.ToLower(factor(anchor))
					Case sortMethodDefine.number
						item.sortMethod = sortMethodDefine.number
						anchor += 1L
					Case sortMethodDefine.string
						item.sortMethod = sortMethodDefine.string
						anchor += 1L
					Case sortMethodDefine.utf8
						item.sortMethod = sortMethodDefine.utf8
						anchor += 1L
					' The unknown letter is not consumed, so it stays in the text handed to
					' the column conversion, which then fails.
					Case Else
						item.sortMethod = sortMethodDefine.string
				End Select
				' `TryParse` leaves the column at 0 on failure, and the item is still added below.
				' A bad key therefore sorts on column 0 while the function reports `False`. A key
				' holding only a sign is added the same way.
				If Not Int64.TryParse(stringUtils.strright(factor, length - anchor), item.columnIndex) Then
					rev = False
				End If
			Else
				rev = False
			End If
			factors.push_back(item)
		End If
		Return rev
	End Function
	Public Function initial(ByVal factors As vector(Of String)) As Boolean
		Dim i As Long
		Dim length As Long
		Dim rev As Boolean = True
		If Me.factors Is Nothing Then
			Me.factors = New vector(Of factorDefine)()
		Else
			Me.factors.clear()
		End If
		' Every key is parsed even after one fails, so the result is `False` if any key failed,
		' with all keys kept.
		If Not factors Is Nothing Then
			length = factors.size - 1
			For i = 0 To length
				If Not parseFactor(factors(i)) Then
					rev = False
				End If
			Next i
		End If
		Return rev
	End Function
	Protected Friend Function comparelite(ByVal x As vector(Of String), ByVal y As vector(Of String), ByVal factor As factorDefine) As Long
		' A column missing from either row makes this key a tie, so shorter rows do not stop the
		' comparison.
		If x Is Nothing OrElse y Is Nothing OrElse factor Is Nothing OrElse factor.columnIndex >= x.size OrElse factor.columnIndex >= y.size Then
			Return 0
		End If
		Dim leftv As Double
		Dim rightv As Double
		Dim leftb As bytes
		Dim rightb As bytes
		Dim leftstr As String
		Dim rightstr As String
		Dim rev As Long
		Select Case factor.sortMethod
			Case sortMethodDefine.number
				' Numeric keys convert the cell text to Double, so "10" sorts after "9", whereas
				' as strings "10" would come first.
				leftv = Convert.ToDouble(x(factor.columnIndex))
				rightv = Convert.ToDouble(y(factor.columnIndex))
				If leftv > rightv Then
					rev = 1L
				ElseIf leftv < rightv Then
					rev = -1L
				Else
					rev = 0L
				End If
			Case sortMethodDefine.utf8
				'UTF8 compare
				leftb = Nothing
				rightb = Nothing
				leftb = New bytes(encoding.encoding.utf8().GetBytes(x(factor.columnIndex)))
				rightb = New bytes(encoding.encoding.utf8().GetBytes(y(factor.columnIndex)))
				rev = leftb.CompareTo(rightb)
			Case Else
				leftstr = x(factor.columnIndex)
				rightstr = y(factor.columnIndex)
				If leftstr > rightstr Then
					rev = 1L
				ElseIf leftstr < rightstr Then
					rev = -1L
				Else
					rev = 0L
				End If
		End Select
		' Descending order flips the sign, so 1 becomes -1.
		If Not factor.ascend Then
			rev = -rev
		End If
		Return rev
	End Function
	Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
		' Errors are resumed past, so a failing comparison never throws out of the sort. If the
		' objects cannot be taken as string vectors, the result stays 0.
		On Error Resume Next
		Dim i As Long
		Dim tempresult As Integer

		Dim rev As Integer
		Dim l As vector(Of String) = Nothing
		Dim r As vector(Of String) = Nothing
		l = x
		r = y
		If Not (l Is Nothing Or r Is Nothing Or factors Is Nothing) Then
			' For example, with keys "-n1" and "s0", the rows ["b","5"] and ["a","5"] tie on
			' column 1, and then "b" > "a" gives 1.
			For i = 0 To factors.size - 1
				tempresult = comparelite(l, r, factors(i))
				If tempresult <> 0 Then
					Exit For
				End If
			Next i
			rev = tempresult
		Else
			'invalid comparison,may terminate compare.
		End If
		Return rev
	End Function
	Public Sub New(Optional ByVal factors As vector(Of String) = Nothing)
		Me.factors = Nothing
		If Not factors Is Nothing Then
			initial(factors)
		End If
	End Sub
End Class
