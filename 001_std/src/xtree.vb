' Implements an unbalanced binary search tree of distinct keys, linked through left, right and
' father pointers, with a root and a running node count. insert walks down by comparison and hangs
' a new leaf, or overwrites the key of an equal node. erase unlinks a node and splices its
' subtrees back into its father's slot. The shared helpers min, max, findNode and jmpNode are also
' used by the iterator for stepping, and derived classes supply Clone and can use copyTree to
' duplicate the structure.
Partial Public MustInherit Class xtree(Of keyType As IComparable)
	Implements ICloneable
	Public MustOverride Function Clone() As Object Implements ICloneable.Clone

#Region "member"
	Protected Friend root As node
	''' <summary>
	''' insert, erase and clear keep this current, so size returns it without walking the tree.
	''' </summary>
	Protected Friend nodeCount As Long
#End Region

	'接口
	Protected Friend Sub deleteTree(ByRef root As node)
		' Both subtrees are dropped recursively, and then the ByRef slot itself is cleared, so
		' clear leaves root as Nothing.
		If root IsNot Nothing Then
			deleteTree(root.leftChild)
			deleteTree(root.rightChild)
			root = Nothing
		End If
	End Sub

	''' <summary>
	''' Moves the ByRef argument down to the leftmost, smallest node of its subtree, and leaves
	''' Nothing unchanged.
	''' </summary>
	Protected Friend Shared Function min(ByRef iterator As node) As Boolean
		If iterator Is Nothing Then
			Return False
		End If
		While iterator.leftChild IsNot Nothing
			iterator = iterator.leftChild
		End While
	End Function

	''' <summary>
	''' Moves the ByRef argument down to the rightmost, largest node of its subtree.
	''' </summary>
	Protected Friend Shared Function max(ByRef iterator As node) As Boolean
		If iterator Is Nothing Then
			Return False
		End If
		While iterator.rightChild IsNot Nothing
			iterator = iterator.rightChild
		End While
	End Function

	Protected Friend Shared Sub jmpNode(ByRef iterator As node, ByVal left As Boolean)
		iterator = findNode(iterator, left)
	End Sub

	''' <summary>
	''' The iterator passes prev as left, so stepping back looks at the left child.
	''' </summary>
	Protected Friend Shared Function findNode(ByRef iterator As node, ByVal left As Boolean) As node
		If left Then
			Return iterator.leftChild
		Else
			Return iterator.rightChild
		End If
	End Function

	Protected Overloads Function [erase](ByVal iterator As node) As Boolean
		Dim leftWay, rightWay As Boolean
		Dim replace_node As node
		If iterator Is Nothing Then
			Return False
		End If
		leftWay = False
		rightWay = False
		replace_node = Nothing
		' Records which child slot of the father points at the node, so the replacement lands in
		' that same slot; a node with no father is the root.
		If iterator.father IsNot Nothing Then
			If iterator.father.leftChild Is iterator Then
				leftWay = True
			Else
				If _debug.isdebugmode() Then
					_debug.assert(iterator.father.rightChild Is iterator, "iterator.father.rightChild is not iterator.")
				End If
				rightWay = True
			End If
		End If
		If iterator.leftChild Is Nothing AndAlso _
			iterator.rightChild Is Nothing Then

			replace_node = Nothing
		ElseIf iterator.leftChild Is Nothing Then
			replace_node = iterator.rightChild
		ElseIf iterator.rightChild Is Nothing Then
			replace_node = iterator.leftChild
		Else
			' With two children, one side is chosen at random. The other subtree is hung under the
			' extreme node of the chosen side, and the chosen child takes the erased place.
			' Example: erasing 5 with left child 3 (right child 4) and right child 8 on a left
			' pick hangs 8 under 4, and 3 replaces 5.
			If base.rnd(0, 2, True, False) = 0 Then
				replace_node = iterator.leftChild
				While replace_node.rightChild IsNot Nothing
					replace_node = replace_node.rightChild
				End While
				replace_node.rightChild = iterator.rightChild
				iterator.rightChild.father = replace_node
				replace_node = iterator.leftChild
			Else
				replace_node = iterator.rightChild
				While replace_node.leftChild IsNot Nothing
					replace_node = replace_node.leftChild
				End While
				replace_node.leftChild = iterator.leftChild
				iterator.leftChild.father = replace_node
				replace_node = iterator.rightChild
			End If
		End If
		' The replacement goes into the recorded slot, or into root when the node had no father.
		If leftWay Then
			iterator.father.leftChild = replace_node
		ElseIf rightWay Then
			iterator.father.rightChild = replace_node
		Else
			root = replace_node
		End If
		If replace_node IsNot Nothing Then
			replace_node.father = iterator.father
		End If
		iterator = Nothing
		nodeCount -= 1
		Return True
	End Function

	Public Overloads Function [erase](ByVal it As iterator) As Boolean
		Return [erase](it.instance())
	End Function

	Public Overloads Function [erase](ByVal key As keyType) As Boolean
		' find wraps the matching node, or Nothing for a missing key, and the iterator overload
		' erases what that iterator holds.
		Dim it As iterator = find(key)
		Return [erase](it)
	End Function

	Public Sub clear()
		deleteTree(root)
		nodeCount = 0
	End Sub

	Public Function empty() As Boolean
		' Emptiness is judged by root rather than by nodeCount.
		Return root Is Nothing
	End Function

	Public Function begin() As iterator
		' Starting at the leftmost node makes forward iteration run in ascending key order; an
		' empty tree gives an iterator on Nothing.
		Dim iter As node = root
		min(iter)
		Return New iterator(iter)
	End Function

	Public Function rbegin() As iterator
		Dim iter As node = root
		max(iter)
		Return New iterator(iter)
	End Function

	Public Function [end]() As iterator
		' end and rend return the same shared iterator built over Nothing.
		Return _end
	End Function

	Public Function rend() As iterator
		Return _end
	End Function

	Private Shared Sub copyTreeByNode(ByVal dest As node, ByVal source As node)
		If dest Is Nothing OrElse source Is Nothing Then
			Return
		End If
		' Source and dest are walked in step: each existing source child is copied into dest's
		' slot through _clone.copy, given dest as its father, and then recursed into.
		If source.leftChild IsNot Nothing Then
			_clone.copy(dest.leftChild, source.leftChild)
			dest.leftChild.father = dest
			copyTreeByNode(dest.leftChild, source.leftChild)
		End If
		If source.rightChild IsNot Nothing Then
			_clone.copy(dest.rightChild, source.rightChild)
			dest.rightChild.father = dest
			copyTreeByNode(dest.rightChild, source.rightChild)
		End If
	End Sub

	Protected Shared Sub copyTree(ByRef dest As xtree(Of keyType),
		ByVal source As xtree(Of keyType))

		' An empty source leaves dest untouched, including its nodeCount.
		If source.root Is Nothing Then
			Return
		End If
		' The root is copied first, because copyTreeByNode returns at once while dest.root is
		' Nothing.
		_clone.copy(dest.root, source.root)
		copyTreeByNode(dest.root, source.root)
		_clone.copy(dest.nodeCount, source.nodeCount)
	End Sub

	Public Function size() As Long
		Return nodeCount
	End Function

	Public Overloads Function insert(ByVal k As keyType) As iterator
		Return insert(New node(k))
	End Function

	Public Overloads Function insert(ByVal newNode As iterator) As iterator
		If newNode IsNot Nothing Then
			' Inserts the key the iterator points at, or returns end when the iterator is Nothing.
			Return insert(+newNode)
		Else
			Return [end]()
		End If
	End Function

	Protected Overloads Function insert(ByVal newNode As node) As iterator
		If newNode IsNot Nothing Then
			Dim iter As node = root
			Dim father As node = Nothing

			While iter IsNot Nothing
				' The loop descends as find does, while remembering the last node visited, which
				' becomes the new leaf's father.
				father = iter
				If iter.compareTo(newNode) < 0 Then
					iter = iter.rightChild
				ElseIf iter.compareTo(newNode) > 0 Then
					iter = iter.leftChild
				Else
					' An equal key is not added again: the existing node's key is overwritten, and
					' the count stays the same.
					iter.copy(newNode)
					Exit While
				End If
			End While
			' Example: inserting 6 under root 5 with right child 8 goes right at 5 and left at 8,
			' ending with father 8. Since 8 compares greater than 6, the new node becomes 8's left
			' child.
			If iter Is Nothing Then
				_clone.copy(iter, newNode)

				If father Is Nothing Then
					' An empty tree makes the new node the root.
					root = iter
				ElseIf father.compareTo(newNode) < 0 Then
					father.rightChild = iter
				Else
					father.leftChild = iter
				End If
				iter.father = father
				nodeCount += 1
			End If
			Return New iterator(iter)
		Else
			Return [end]()
		End If
	End Function

	Public Sub New()
		' A new tree starts empty, because clear sets root to Nothing and nodeCount to 0.
		clear()
	End Sub

	''' <summary>
	''' A single end iterator over Nothing is shared by every tree of this keyType.
	''' </summary>
	Protected Friend Shared _end As iterator = New iterator(CType(Nothing, node))
End Class
