' Rebuilds key-value pairs from a nettransData by reading its fields two at a time: the
' even-indexed field is the key and the next one is its value, both read as UTF-8 text through
' take(Of String).
Option Explicit
Option Strict

Imports std

Public Module nettransDataParser
    '''<summary>
    ''' parse data back to pairs
    '''</summary>
    Public Function keyvaluepair(ByVal data As nettransData, ByRef pairs As vector(Of pair(Of String, String))) As Boolean
        _debug.assert(data IsNot Nothing, "data is nothing when parse nettransData")

        If pairs Is Nothing Then
            pairs = New vector(Of pair(Of String, String))
        Else
            pairs.clear()
        End If

        Dim i As Int64
        ' With an odd field count, the last key's value is read past the end, where take returns
        ' Nothing.
        For i = 0 To data.fieldCount - 1 Step 2
            pairs.push_back(pair.make_pair(data.take(Of String)(i), data.take(Of String)(i + 1)))
        Next
        Return True
    End Function
    '''<summary>
    ''' parse nettransData back to pairss
    '''</summary>
    Public Function keyvaluepair(ByVal data As nettransData, ByRef pairs As map(Of String, String)) As Boolean
        _debug.assert(data IsNot Nothing, "data is nothing when parse nettransData")
        If pairs Is Nothing Then
            pairs = New map(Of String, String)
        Else
            pairs.clear()
        End If

        Dim i As Int64
        For i = 0 To data.fieldCount - 1 Step 2
            pairs.data(data.take(Of String)(i)) = data.take(Of String)(i + 1)
        Next
        Return True
    End Function
End Module
