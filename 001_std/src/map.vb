' Keeps key-value pairs sorted in an xtree whose elements are signedpair objects. Each pair
' carries a sign computed from its key when make_pair builds it. Pairs are ordered by sign first
' and key second, never by value. Because of that, find and erase look keys up with a probe pair
' whose value is Nothing. The indexer combines find with insert, and Clone fills a fresh map with
' copyTree.
Partial Public Class map(Of keyType As IComparable, valueType)
    Inherits xtree(Of map(Of keyType, valueType).signedpair)
    Public Class signedpair
        Inherits pair(Of keyType, valueType)
        ''' <summary>
        ''' Set by make_pair from the stored key; CompareTo reads it before the key, so a pair
        ''' inserted without it would sort in the wrong place.
        ''' </summary>
        Protected Friend _sign As UInteger
        Public Overrides Function CompareTo(ByVal obj As Object) As Integer

            With CType(obj, signedpair)
                CompareTo = _sign.CompareTo(._sign)
                If CompareTo = 0 Then
                    ' The value is never compared, so two pairs with the same key are equal
                    ' whatever their values.
                    CompareTo = first.CompareTo(.first)
                End If
            End With
        End Function

        Public Overrides Function Clone() As Object
           
           Clone = make_pair(Me.first, Me.second)

        End Function
        Public Sub New()
            ' Passes True so pair skips allocating first and second, which make_pair fills by copy
            ' right after.
            MyBase.New(True)
        End Sub
    End Class

    Protected Shared Function make_pair(ByVal first As keyType, ByVal second As valueType) As signedpair
        make_pair = New signedpair
        copy(make_pair.first, first)
        copy(make_pair.second, second)
        ' The sign is taken from the copied key, so it matches what CompareTo will see.
        make_pair._sign = signing(make_pair.first)
    End Function

    ''' <summary>
    ''' return a released pointer to the new value
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="key"></param>
    ''' <returns>a released pointer to new value, don't write to it.</returns>
    Overridable Shadows Function insert(ByVal key As keyType, ByVal value As valueType) As iterator
        Dim node As New node(make_pair(key, value))
        Return MyBase.insert(node)
    End Function
    Overridable Shadows Function [erase](ByVal key As keyType) As Boolean

        Return MyBase.erase(make_pair(key, Nothing))

    End Function
    Shadows Function [erase](ByVal it As iterator) As Boolean
        Return MyBase.erase(it)
    End Function


    Default Public Property data(ByVal key As keyType) As valueType
        Get
            Dim find As iterator
            find = Me.find(key)
            If find = [end]() Then
                ' Reading a missing key inserts a freshly allocated value, so a lookup can grow
                ' the map.
                find = insert(key, alloc(Of valueType)())
            End If
            Return (+find).second
        End Get
        Set(ByVal value As valueType)
            Dim find As iterator
            find = Me.find(key)
            If find = [end]() Then
                find = insert(key, value)
            Else
                ' Only the value is overwritten; key and sign stay as they were, so the pair's
                ' place in the order is unchanged.
                copy((+find).second, value)
            End If

        End Set
    End Property
    Shadows Function find(ByVal key As keyType) As iterator
        Return MyBase.find(make_pair(key, Nothing))
    End Function
    Public Overrides Function Clone() As Object

        Clone = New map(Of keyType, valueType)

        copyTree(Clone, Me)

    End Function
    Public Shared Sub perftest()
        Dim map1 As New map(Of String, String)
        Dim iter As map(Of String, String).iterator
        Dim i As Int32
        Call performance.perfCheckPoint(Nothing, "start import " & 100000 & " string pairs to map", True, 0)
        ' 0 To 100000 is inclusive, so each loop inserts 100001 GUID pairs.
        For i = 0 To 100000
            map1.insert(createGUID(), createGUID())
        Next i
        Call performance.perfCheckPoint(Nothing, "done import", True, 0)

        iter = Nothing
        Call performance.perfCheckPoint(Nothing, "start to traversal", True, 0)
        iter = map1.begin
        While iter <> map1.end
            iter += 1
        End While
        Call performance.perfCheckPoint(Nothing, "done traversal", True, 0)

        Call performance.perfCheckPoint(Nothing, "start to delete all elements", True, 0)
        iter = map1.begin
        While iter <> map1.end
            Call CType(map1, xtree(Of map(Of String, String).signedpair)).erase(iter)
            ' Restarts from begin after every erase instead of reusing the erased iterator.
            iter = map1.begin
        End While
        Call performance.perfCheckPoint(Nothing, "done delete", True, 0)
        Call performance.perfCheckPoint(Nothing, "start import " & 100000 & " string pairs to map", True, 0)
        For i = 0 To 100000
            map1.insert(createGUID(), createGUID())
        Next i
        Call performance.perfCheckPoint(Nothing, "done import", True, 0)
        Call performance.perfCheckPoint(Nothing, "start to clear", True, 0)
        map1.clear()
        Call performance.perfCheckPoint(Nothing, "done clear", True, 0)

        Return
    End Sub
    Public Shared Shadows Sub unittest()
        Return
    End Sub
End Class
