' Tests whether characters fall in the inclusive range between hanziLowerbound and hanziUpbound,
' and turns such a character into a zero-based index from the lower bound; trieSolution maps any
' Char to its code unit for a table of charCount entries.
Option Explicit On
Option Strict On

Namespace language.CJKShare
Public Module CJKShare
    Public ReadOnly hanziUpbound As UInteger = &H9FBBUI
    Public ReadOnly hanziLowerbound As UInteger = &H4E00UI

    Public Function isCJKHanzi(ByVal c As Char) As Boolean
        Dim index As UInteger = Convert.ToUInt32(c)

        Return (index >= hanziLowerbound) AndAlso (index <= hanziUpbound)
    End Function

    Public Function isCJKWord(ByVal s As String) As Boolean
        ' An empty string is not a word; otherwise every character must be in the range.
        If stringUtils.isemptystring(s) Then
            Return False
        End If
        For Each c As Char In s
            If Not isCJKHanzi(c) Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Function CJKHanziToIndex(ByVal c As Char) As UInteger
        ' Call this only for a character that passes isCJKHanzi: the lower bound maps to 0, and a
        ' character below it makes the UInteger subtraction overflow and throw.
        Return Convert.ToUInt32(c) - hanziLowerbound
    End Function
End Module

Namespace trieSolution
Public Module trieSolution
    ''' <summary>
    ''' &amp;H10000 is 65536, one slot for each possible Char value, so charToIndex always returns
    ''' an index below charCount.
    ''' </summary>
    Public Const charCount As Integer = &H10000I
    Public Function charToIndex(ByVal c As Char) As UInteger
        Return CType(Convert.ToInt32(c), UInteger)
    End Function
End Module
End Namespace 'language.CJKShare.trieSolution
End Namespace
