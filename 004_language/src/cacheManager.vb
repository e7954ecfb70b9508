' Keeps a size-limited key/value cache. _map holds the values, and _mapheap holds a reverseDate
' built from the insertion time for the same keys. When the count exceeds the capacity, add evicts
' the key that _mapheap yields first. Both structures must hold the same key set; size and empty
' assert this in debug mode. Locking through startmutex and endmutex only happens when the
' instance was created thread-safe; otherwise _mutex stays Nothing and those calls do nothing.
Imports System.Threading

Partial Public Class cacheManager(Of nameType As IComparable, valueType)
  Public Const defaultCacheSize As Long = 1024
  Public Const defaultRetireTicks As Long = -1
  Public Const defaultThreadsafe As Boolean = False
  Protected Friend _map As std.map(Of nameType, valueType) = Nothing
  Protected Friend _mapheap As std.mapheap(Of nameType, reverseDate) = Nothing
  Protected Friend _size As Long = defaultCacheSize
  Protected Friend _mutex As Mutex = Nothing
  Protected Friend _retireticks As Long = defaultRetireTicks
  Protected Friend Sub initial(Optional ByVal threadsafe As Boolean = defaultThreadsafe, Optional ByVal cachesize As Long = defaultCacheSize, Optional ByVal retireticks As Long = defaultRetireTicks)
    '得到valuetype的clone函数负责
    If _debug.isdebugmode AndAlso (Not _clone.isCloneable(Of valueType)()) Then
      _errorHandle.raiseError("cache type which is not cloneable " & GetType(valueType).FullName & ", may cause data lost or corrupt.", errorHandle.errorType.warning)
    End If
    _map = New std.map(Of nameType, valueType)
    _mapheap = New std.mapheap(Of nameType, reverseDate)
    If threadsafe Then
      _mutex = New Mutex
    End If
    _size = cachesize
    _retireticks = retireticks
  End Sub
  ''' <summary>
  ''' Three constructors differ only in parameter order. For example, New(1024, True) binds to the
  ''' second one, and New(True) binds to the third.
  ''' </summary>
  Public Sub New(ByVal cachesize As Long, ByVal retireticks As Long, Optional ByVal threadsafe As Boolean = defaultThreadsafe)
    initial(threadsafe, cachesize, retireticks)
  End Sub
  Public Sub New(ByVal cachesize As Long, ByVal threadsafe As Boolean, Optional ByVal retireticks As Long = defaultRetireTicks)
    initial(threadsafe, cachesize, retireticks)
  End Sub
  Public Sub New(Optional ByVal threadsafe As Boolean = defaultThreadsafe, Optional ByVal cachesize As Long = defaultCacheSize, Optional ByVal retireticks As Long = defaultRetireTicks)
    initial(threadsafe, cachesize, retireticks)
  End Sub
  Public Function retireticks() As Long
    Return _retireticks
  End Function
  Public Function mutex() As Mutex
    Return _mutex
  End Function
  Public Function cachesize() As Long
    Return _size
  End Function
  Protected Friend Sub startmutex()
    If Not _mutex Is Nothing Then
      ' The assert wraps WaitOne, which blocks until the lock is held. A Mutex can be reacquired
      ' by the thread that owns it, so nested calls on one thread do not deadlock.
      assert(_mutex.WaitOne, "cannot lock _mutex.")
    End If
  End Sub
  Protected Friend Sub endmutex()
    If Not _mutex Is Nothing Then
      ' ReleaseMutex throws if the calling thread does not own the mutex, so each endmutex must
      ' pair with a startmutex on the same thread.
      _mutex.ReleaseMutex()
    End If
  End Sub
  Public Sub add(ByVal name As nameType, ByVal value As valueType)
    startmutex()
    _map.insert(name, value)
    _mapheap.insert(name, CType(Now, reverseDate))

    ' size() runs while the lock is held; in debug mode it locks again and releases once, which
    ' the reentrant Mutex allows. At most one entry is evicted per add, so with a capacity of
    ' 1024, the 1025th distinct key removes one key.
    If size() > _size Then
      Dim oldname As nameType = Nothing
      assert(_mapheap.pop_front(oldname, Nothing) <> -1, "_mapheap.pop_front(oldname, Nothing)) = npos")
      assert(_map.erase(oldname), "_map.erase(oldname) returns false. oldname = " & Convert.ToString(oldname))
    End If
    endmutex()
  End Sub
  Public Function have(ByVal name As nameType) As Boolean
    Dim temp As valueType = Nothing
    Return [get](name, temp)
  End Function
  Public Function [get](ByVal name As nameType) As valueType
    Dim r As valueType = Nothing
    ' A stored Nothing is replaced with a freshly allocated value and read back; a missing key
    ' returns the type's default. For value types r is never Nothing, so the branch is skipped.
    If [get](name, r) AndAlso r Is Nothing Then
      add(name, alloc(Of valueType)())
      [get](name, r)
    End If
    Return r
  End Function
  Public Sub clear()
    startmutex()
    _map.clear()
    _mapheap.clear()
    If _debug.isdebugmode Then
      assert(empty(), "cannot clear.")
    End If
    endmutex()
  End Sub
  '内部用于提供速度的函数
  Protected Function eraseImpl(ByVal name As nameType) As Boolean
    If _map.erase(name) Then
      assert(_mapheap.erase(name), "_mapheap.erase(name) returns false.")
      Return True
    Else
      Return False
    End If
  End Function
  Public Function [erase](ByVal name As nameType) As Boolean
    Dim r As Boolean = False
    startmutex()
    r = eraseImpl(name)
    endmutex()
    Return r
  End Function
  Public Function size() As Long
    '可能是在效率比较重要的时候调用
    If _debug.isdebugmode Then
      startmutex()
      assert(_mapheap.size() = _map.size, "_mapheap.size() <> _map.size()")
      endmutex()
    End If
    Return _map.size
  End Function
  Public Function empty() As Boolean
    '可能是在效率比较重要的时候调用
    If _debug.isdebugmode Then
      startmutex()
      assert(_mapheap.empty() = _map.empty, "_mapheap.empty() <> _map.empty()")
      endmutex()
    End If
    Return _map.empty
  End Function
  Public Shared Sub cacheManagerUnittest()
    Console.WriteLine("**** cacheManagerUnitTest *****")
    Dim bclear As Boolean = True
    Dim cache As cacheManager(Of String, Integer) = Nothing
    ' The test cache is thread-safe, has the default capacity and uses -1 retire ticks.
    cache = New cacheManager(Of String, Integer)(True, defaultCacheSize, -1)
    Dim key As String = Nothing
    Dim value As Double = 0
    ' Key/value pairs are read until input ends (ReadLine returns Nothing), then lookups are read
    ' the same way. The cache is then cleared and the whole sequence runs once more.
    Do
      Do
        Console.Write("input key string ")
        key = Console.ReadLine()
        If key Is Nothing Then
          Exit Do
        End If

        Dim tmps As String = Nothing
        Do
          Console.Write("input value double ")
          tmps = Console.ReadLine()
        Loop Until convertor.convertor.todouble(tmps, value)

        ' CInt rounds half to even, so an entered 2.5 is stored as 2 and 3.5 as 4.
        cache.add(key, CInt(value))
      Loop

      Console.WriteLine("cache.size() = " & Convert.ToString(cache.size))
      Console.WriteLine("cache.empty() = " & Convert.ToString(cache.empty))
      Console.WriteLine("output elements.")
      Do
        Console.Write("input key string ")
        key = Console.ReadLine()
        If key Is Nothing Then
          Exit Do
        End If

        If cache.get(key, value) Then
          Console.WriteLine(key & vbTab & Convert.ToString(value))
        Else
          Console.WriteLine("not existing " & key & " in cacheManager")
        End If
      Loop

      If bclear Then
        bclear = False
        Console.WriteLine("using clear method, and do again.")
        cache.clear()
      Else
        Exit Do
      End If
    Loop

    Console.WriteLine("********************************")

  End Sub
End Class
