' Maps each byte to its own child index, giving 256 slots per trie node.
Namespace language.trieSolution
    Public Module trieSolution
        Public Const charCount As UInt32 = 256

        Public Function byteToIndex(ByVal b As Byte) As UInt32
            Return b
        End Function

    End Module
End Namespace
