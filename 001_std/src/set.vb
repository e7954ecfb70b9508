''' <summary>
''' Sorted set stored in an xtree of signedkey wrappers, each holding a copy of the key and a sign
''' computed from it. Wrappers are ordered by sign, then key. Implicit conversions move keys in and
''' out, and Clone copies the tree.
''' </summary>
Public Class [set](Of keyType As IComparable)
    Inherits xtree(Of [set](Of keyType).signedkey)
    Public Class signedkey
        Implements IComparable
        Protected [_sign] As UInteger
        Protected [_key] As keyType
        Shared Widening Operator CType(ByVal that As keyType) As signedkey
            Dim converted As signedkey
            converted = New signedkey
            copy(converted._key, that)
            converted._sign = signing(that)
            Return converted
        End Operator
        Shared Widening Operator CType(ByVal that As signedkey) As keyType
            Dim i As keyType = Nothing
            copy(i, that._key)
            Return i
        End Operator

        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

            Dim that As signedkey
            that = CType(obj, signedkey)
            CompareTo = Me._sign.CompareTo(that._sign)
            If CompareTo = 0 Then
                CompareTo = Me._key.CompareTo(that._key)
            End If

        End Function

        ''' <summary>
        ''' Unary plus returns the stored key itself, without the copy that the conversion to
        ''' keyType makes.
        ''' </summary>
        Shared Operator +(ByVal [this] As signedkey) As keyType
            Return [this]._key
        End Operator

    End Class
    Default Public ReadOnly Property data(ByVal index As Int32) As keyType
        Get
            ' Steps index positions from begin, so the cost grows with index; 0 yields the first
            ' element in sign-then-key order.
            Dim i As iterator
            i = begin()
            i += index
            Return +i
        End Get
    End Property
    Public Overrides Function Clone() As Object

        Clone = New [set](Of keyType)

        copyTree(Clone, Me)

    End Function
End Class
