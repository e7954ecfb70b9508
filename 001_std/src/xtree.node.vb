' Defines a tree node holding one key plus left, right and father links. Nodes are ordered purely
' by their keys, so the tree can compare a stored node with either a search key or another node.
Partial Public MustInherit Class xtree(Of keyType As IComparable)
	Public NotInheritable Class node
		Implements ICloneable, IComparable
		Protected Friend Key As keyType
		Protected Friend leftChild, rightChild, father As node

		''' <summary>
		''' Only the key is carried over. Child and father links stay unset, and copyTreeByNode
		''' wires the children and their fathers.
		''' </summary>
		Public Function Clone() As Object Implements System.ICloneable.Clone
			Return New node(Key)
		End Function

		Public Function copy(ByVal that As keyType) As Boolean
			' Key is filled through _clone.copy, and True is returned in every case.
			_clone.copy(Key, that)
			Return True
		End Function

		Public Function copy(ByVal that As node) As Boolean
			copy(that.Key)
			Return True
		End Function

		Public Function compareTo(ByVal that As keyType) As Integer
			' The sign follows keyType's CompareTo: it is negative when this node's key sorts
			' before that key, and positive when it sorts after.
			Return Key.CompareTo(that)
		End Function

		Public Function compareTo(ByVal that As node) As Integer
			Return compareTo(that.Key)
		End Function

		Public Sub clear()
			leftChild = Nothing
			rightChild = Nothing
			father = Nothing
		End Sub

		Public Sub New(ByVal that As keyType)
			' A node built from a key or from another node gets only the key, and its links stay
			' Nothing.
			copy(that)
		End Sub

		Public Sub New(ByVal that As node)
			copy(that)
		End Sub

		Public Sub New()
			clear()
		End Sub

		Public Shared Operator +(ByVal this As node) As keyType
			Return this.Key
		End Operator

		Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
			' The object is cast to a node through convertor and then compared by key.
			Return compareTo(convertor.convertor.cast(Of node)(obj, True))
		End Function
	End Class
End Class
