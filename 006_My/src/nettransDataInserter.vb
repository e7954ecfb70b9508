Option Explicit

Imports std

Public Module nettransDataInserter
    '''<summary>
    ''' provide convenient and consistant operation for 'key value' pair
    '''</summary>
    '''<remarks>
    ''' for storage as xml/json format<br/>
    ''' json is nettransData.keyvaluepair(Of {string, string})(nettransData)<br/>
    ''' xml format is <pre>
    '''&lt;kv&gt;<br/>
    ''' 	&lt;pairs key='key' value='value' /&gt;<br/>
    ''' 	&lt;pairs key='key' value='value' /&gt;<br/>
    ''' &lt;/kv&gt;
    ''' </pre>
    '''<br/>
    ''' for ease of json/xml storage key type is restricted to string<br/>
    ''' but value type is not restricted to string
    '''</remarks>

    '''<summary>
    '''insert pairs to data according to 'key value' pair rule.
    '''</summary>
    '''<remarks>
    ''' convert data back to [key value] pairs
    ''' always convert keyvalue to string.
    '''</remarks>
    Public Function keyvaluepair(ByRef data As nettransData,
                                 ByVal pairs As vector(Of pair(Of String, String)),
                                 Optional ByVal clearOriginalData As Boolean = True) As Boolean
        ' Each pair becomes two consecutive fields, key then value. Two pairs produce four fields.
        _debug.assert(pairs IsNot Nothing, "pairs is nothing when insert nettransData")

        Dim i As Int64
        ' data is ByRef, so a Nothing argument is replaced with a new instance. With
        ' clearOriginalData False, the pairs are appended after the existing fields, and the
        ' parser pairs fields from index 0.
        If data Is Nothing Then
            data = New nettransData
        ElseIf clearOriginalData Then
            data.clear()
        End If

        For i = 0 To pairs.size - 1
            data.insert(Of String)(pairs.at(i).first)
            data.insert(Of String)(pairs.at(i).second)
        Next
        Return True
    End Function

    '''<summary>
    ''' insert pairs at .second to data to form key-value records according to 'key value' pair rule.
    '''</summary>
    ''' 
    ''' insert pairss to data according to 'key value' pair rule.<br/>
    '''<remarks>
    ''' always convert keyvalue to string.<br/>
    ''' iterate std.map(Of String, String) beginning from lowest key to highest key<br/>
    ''' a caveat if the map is in descent order when iterating.
    ''' </remarks>
    Public Function keyvaluepair(ByRef data As nettransData,
                                 ByVal pairs As map(Of String, String),
                                 Optional ByVal clearOriginalData As Boolean = True) As Boolean
        _debug.assert(pairs IsNot Nothing, "pairs is nothing when insert nettransData")
        If data Is Nothing Then
            data = New nettransData
        ElseIf clearOriginalData Then
            data.clear()
        End If

        Dim iter As map(Of String, String).iterator = Nothing
        ' The map's iteration order decides the field order on the wire.
        iter = pairs.begin
        While iter <> pairs.end
            data.insert(Of String)((+iter).first)
            data.insert(Of String)((+iter).second)

            iter += 1
        End While
        Return True
    End Function
End Module
