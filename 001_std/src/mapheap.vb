''' <summary>
''' Keys with a value each, kept as a heap on the values: pop_front takes the key of the largest
''' value, the one inserted first among equal values.
''' </summary>
Public Class mapheap(Of keyType As IComparable, valueType As IComparable)
    ''' <summary>
    ''' Returned by pop_front when nothing is held.
    ''' </summary>
    Public Const npos As Int64 = -1
    Private Class item
        Public key As keyType
        Public value As valueType
        ''' <summary>
        ''' Insertion sequence number taken from inserted, used only to break ties between equal
        ''' values.
        ''' </summary>
        Public order As Int64
    End Class
    ''' <summary>
    ''' heap and index share the same item objects, so erase can look up a key's item and then find
    ''' that item's slot in heap.
    ''' </summary>
    Private heap As vector(Of item)
    Private index As map(Of keyType, item)
    Private inserted As Int64

    Public Sub New()
        clear()
    End Sub

    Public Sub clear()
        heap = New vector(Of item)()
        index = New map(Of keyType, item)()
        inserted = 0
    End Sub

    Public Function size() As Int64
        Return heap.size()
    End Function

    Public Function empty() As Boolean
        Return heap.empty()
    End Function

    ''' <summary>
    ''' Item a belongs above b when its value is larger, or equal and inserted earlier: values 5
    ''' with order 0 and 5 with order 2 put order 0 first.
    ''' </summary>
    Private Function before(ByVal a As Integer, ByVal b As Integer) As Boolean
        Dim c As Integer = heap(a).value.CompareTo(heap(b).value)
        Return c > 0 OrElse (c = 0 AndAlso heap(a).order < heap(b).order)
    End Function

    Private Sub swap(ByVal a As Integer, ByVal b As Integer)
        Dim t As item = heap(a)
        heap(a) = heap(b)
        heap(b) = t
    End Sub

    ''' <summary>
    ''' The parent of slot i is (i - 1) \ 2, so slot 4 compares with slot 1.
    ''' </summary>
    Private Sub up(ByVal i As Integer)
        While i > 0 AndAlso before(i, (i - 1) \ 2)
            swap(i, (i - 1) \ 2)
            i = (i - 1) \ 2
        End While
    End Sub

    Private Sub down(ByVal i As Integer)
        Do
            Dim m As Integer = i
            ' The children of slot i are 2i + 1 and 2i + 2; m ends at whichever of the three
            ' belongs highest.
            For Each c As Integer In {2 * i + 1, 2 * i + 2}
                If c < heap.size() AndAlso before(c, m) Then
                    m = c
                End If
            Next
            If m = i Then
                Exit Do
            End If
            swap(i, m)
            i = m
        Loop
    End Sub

    ''' <summary>
    ''' A key already held takes the new value and counts as inserted now.
    ''' </summary>
    Public Sub insert(ByVal key As keyType, ByVal value As valueType)
        ' Dropping a held key first keeps one item per key in both heap and index.
        [erase](key)
        Dim it As New item() With {.key = key, .value = value, .order = inserted}
        inserted += 1
        index.insert(key, it)
        heap.push_back(it)
        up(heap.size() - 1)
    End Sub

    ''' <summary>
    ''' Returns npos when empty, else 0 with the key and value taken out.
    ''' </summary>
    Public Function pop_front(ByRef key As keyType, ByRef value As valueType) As Int64
        If empty() Then
            Return npos
        End If
        key = heap(0).key
        value = heap(0).value
        [erase](key)
        Return 0
    End Function

    Public Function find(ByVal key As keyType, ByRef value As valueType) As Boolean
        Dim it As map(Of keyType, item).iterator = index.find(key)
        If it = index.end() Then
            Return False
        End If
        value = (+it).second.value
        Return True
    End Function

    Public Function [erase](ByVal key As keyType) As Boolean
        Dim it As map(Of keyType, item).iterator = index.find(key)
        If it = index.end() Then
            Return False
        End If
        ' item does not override Equals, so this linear search matches by reference.
        Dim i As Integer = heap.find((+it).second)
        index.erase(key)
        ' The last item fills the freed slot; when i is already last, this swaps the slot with
        ' itself.
        swap(i, heap.size() - 1)
        heap.pop_back()
        ' The moved item may belong above or below its new slot, and at most one of these calls
        ' moves it.
        If i < heap.size() Then
            up(i)
            down(i)
        End If
        Return True
    End Function
End Class
