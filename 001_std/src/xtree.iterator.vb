' Defines an in-order iterator over tree nodes. It steps to the neighbouring key in either
' direction using child and father links, and exposes the key of its current node.
Partial Public Class xtree(Of keyType As IComparable)
	Public Class iterator
		Inherits randomAccessIterator(Of node)

		Protected Overrides Function traversal(ByVal prev As Boolean) As Boolean
			If p Is Nothing Then
				Return False 'p = _end
			End If

			' When there is a child on the stepping side, the neighbour is the extreme node of
			' that child's subtree: the rightmost going back, the leftmost going forward.
			If findNode(p, prev) IsNot Nothing Then
				jmpNode(p, prev)
				If prev Then
					max(p)
				Else
					min(p)
				End If
			ElseIf p.father IsNot Nothing Then
				' If p is its father's opposite-side child, the father is next. Otherwise the walk
				' climbs while p is the same-side child, then takes one more father step, which
				' yields Nothing past the last node.
				If p Is findNode(p.father, Not prev) Then
					p = p.father
				Else
					While p.father IsNot Nothing AndAlso _
						p Is findNode(p.father, prev)

						p = p.father
					End While
					p = p.father
				End If
			Else
				' A root with no child on the stepping side has no neighbour, so p is set from
				' _end.
				p = CType(_end, node)
			End If
			Return CType(p, pointer(Of node)) <> _end
		End Function

		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(ByVal that As pointer(Of node))
			MyBase.New(that)
		End Sub

		Public Sub New(ByVal that As node)
			MyBase.New(that)
		End Sub

		''' <summary>
		''' Unary + yields the current node's key, and the data property reads it through this
		''' operator.
		''' </summary>
		Public Shared Operator +(ByVal this As iterator) As keyType
			Return +this.p
		End Operator

		Public Shared Operator +(ByVal this As iterator, ByVal steps As Integer) As iterator
			Return CType(this.moved(steps), iterator)
		End Operator

		Public ReadOnly Property data As keyType
			Get
				Return +Me
			End Get
		End Property

		'抽象
		Protected Overrides Function generateInstance() As pointer(Of node)
			Return New iterator()
		End Function
	End Class
End Class
