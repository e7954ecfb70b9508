''' <summary>
''' A prefix tree over arrays of keyT; keyToIndex maps each keyT to one of count child slots.
''' </summary>
Public Class trie(Of keyT, valueT)
    Public Class node
        Public value As valueT
        Public hasValue As Boolean
        ''' <summary>
        ''' How many keyT lead from the root to this node.
        ''' </summary>
        Public length As Int64
        Protected Friend children() As node
    End Class

    Private ReadOnly count As UInt32
    Private ReadOnly keyToIndex As trie(Of keyT).DKeyToIndex
    Private root As node

    Public Sub New(ByVal count As UInt32, ByVal keyToIndex As trie(Of keyT).DKeyToIndex)
        Me.count = count
        Me.keyToIndex = keyToIndex
        clear()
    End Sub

    Public Sub clear()
        root = New node()
    End Sub

    Private Function child(ByVal n As node, ByVal k As keyT, ByVal create As Boolean) As node
        Dim i As UInt32 = keyToIndex(k)
        If n.children Is Nothing Then
            If Not create Then
                Return Nothing
            End If
            ReDim n.children(CInt(count) - 1)
        End If
        If n.children(i) Is Nothing AndAlso create Then
            n.children(i) = New node() With {.length = n.length + 1}
        End If
        Return n.children(i)
    End Function

    Public Sub insert(ByVal key() As keyT, ByVal value As valueT)
        Dim n As node = root
        For Each k As keyT In key
            n = child(n, k, True)
        Next
        n.value = value
        n.hasValue = True
    End Sub

    ''' <summary>
    ''' The node of the longest inserted key that key begins with from start, Nothing when none.
    ''' </summary>
    Public Function findfront(ByVal key() As keyT, Optional ByVal start As Int64 = 0) As node
        Dim n As node = root
        Dim found As node = Nothing
        For i As Int64 = start To key.Length - 1
            n = child(n, key(i), False)
            If n Is Nothing Then
                Exit For
            End If
            If n.hasValue Then
                found = n
            End If
        Next
        Return found
    End Function
End Class
