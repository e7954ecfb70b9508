' Searches the tree from the root by comparing keys, and wraps the matching node, or Nothing when
' no key matches, in an iterator.
Partial Public Class xtree(Of keyType As IComparable)

	Public Function find(ByVal key As keyType) As iterator
		Dim current As node = root
		While current IsNot Nothing
			If current.compareTo(key) < 0 Then
				current = current.rightChild
			ElseIf current.compareTo(key) > 0 Then
				current = current.leftChild
			Else
				Exit While
			End If
		End While
		Return New iterator(current)
	End Function

End Class
