Public Module _signing
    ''' <summary>
    ''' A hash of the key, the same for equal keys: FNV-1a over the characters of a String, the
    ''' key's own hash code otherwise, 0 for Nothing.
    ''' </summary>
    Public Function signing(Of T)(ByVal key As T) As UInteger
        If key Is Nothing Then
            Return 0
        End If
        Dim s As String = TryCast(key, String)
        If s Is Nothing Then
            Return CUInt(CLng(key.GetHashCode()) And &HFFFFFFFFL)
        End If
        Dim h As UInt64 = 2166136261UL
        For Each c As Char In s
            h = ((h Xor AscW(c)) * 16777619UL) And &HFFFFFFFFUL
        Next
        Return CUInt(h)
    End Function
End Module
