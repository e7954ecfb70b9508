Partial Public Class cacheManager(Of nameType As IComparable, valueType)
  ''' <summary>
  ''' True with the value when name is held; an entry older than retireticks (when that is not
  ''' negative) is dropped and counts as missing.
  ''' </summary>
  Public Function [get](ByVal name As nameType, ByRef value As valueType) As Boolean
    Dim r As Boolean = False
    startmutex()
    Dim it As std.map(Of nameType, valueType).iterator = _map.find(name)
    If it <> _map.end() Then
      Dim added As reverseDate = Nothing
      If _retireticks >= 0 AndAlso _mapheap.find(name, added) AndAlso (Now - added.data).Ticks > _retireticks Then
        eraseImpl(name)
      Else
        value = (+it).second
        r = True
      End If
    End If
    endmutex()
    Return r
  End Function
End Class
