''' <summary>
''' Generic trie declaring a delegate that maps a key to a UInteger index.
''' </summary>
Public Class trie(Of keyT)

Delegate Function DKeyToIndex(ByVal k As keyT) As UInteger
End class
