' Keeps a set of storage slices, one per file in the configured data path, on top of a base class
' that runs per-slice operations through distrOperation. start calls open, which creates the
' folder if needed, matches files to slices by index, sizes each slice's memory buffer and opens
' every file through openInfo, then registers a heartbeat handler. write picks a random non-full
' slice under slicesmutex or adds a new one, writes outside the lock, then updates the cache.
' capacity and full measure free disk space against a reserve.
Imports driveScan
Imports storoom
Imports slice = storoom.storageInterface

Public Class slices : Inherits storoomc.storoomDistrOper
  ''' <summary>
  ''' initialSlice clamps a computed buffer size into this 16 KiB to 8 MiB range; a memoryBuffSize
  ''' read from config is used as given, without clamping.
  ''' </summary>
  Public Const sliceBuffSizeUpperBound As Integer = 1024 * 1024 * 8
  Public Const sliceBuffSizeLowerBound As Integer = 1024 * 16

  ''' <summary>
  ''' Held by write while it picks a slice or appends and prepares a new one.
  ''' </summary>
  Protected slicesmutex As New System.Threading.Mutex

  ''' <summary>
  ''' One per index in open's file list: initialInfo records the file for that index and
  ''' operationImpl opens the slice paired with it.
  ''' </summary>
  Protected Class openInfo : Inherits storoomc.storoomDistrOper.openInfo(Of String())
    Public filename As String = Nothing
    Sub New()
    End Sub
    ''' <summary>
    ''' Only the file name is kept, without its folder, and only when the base setup succeeds;
    ''' otherwise filename stays Nothing and False is returned.
    ''' </summary>
    Public Overrides Function initialInfo(ByVal index As Integer, ByVal arg As std.pair(Of String(), std.vector(Of storoomc.storageInterface))) As Boolean
      If MyBase.initialInfo(index, arg) Then
        _clone.copy(filename, System.IO.Path.GetFileName(arg.first(index)))
        Return True
      Else
        Return False
      End If
    End Function
    Public Overrides Function operationImpl() As Boolean
      Dim ret As Boolean = CType(slice, slice).open(filename)
      ' A failed open is logged as a runtime error and reported as False to the caller.
      If Not ret Then raiseError("cannot open slice file " & filename, errorHandle.errorType.runtime, ChrW(0), False, 0)
      Return ret
    End Function
    Public Shared Function createInfo() As openInfo
      Return New openInfo()
    End Function
  End Class

  ''' <summary>
  ''' Registered in start as the base class's unhealthy-slice handler; a failed heartbeat is logged
  ''' as critical, yet the result is True either way.
  ''' </summary>
  Private Function sliceUnhealth(byref slice as storoomc.storageInterface) as Boolean
    If Not CType(slice, slice).heartbeat() Then raiseError("cannot restore slice, filename " & CType(slice, slice).filename, errorHandle.errorType.critical, ChrW(0), False, 0)

    Return True
  End Function

  ''' <summary>
  ''' open runs before the handler is set and before the base class starts.
  ''' </summary>
  Public Overrides Sub start()
    open
    sliceUnhealthHandle = AddressOf sliceUnhealth
    MyBase.start()
  End Sub
  ''' <summary>
  ''' Always reports True; the assert is the only check made.
  ''' </summary>
  Public Overrides Function health() As Boolean
    On Error Resume Next
    _debug.assert(slices IsNot Nothing, "slices is nothing before check health")

    Return True
  End Function
  ''' <summary>
  ''' True when there are no slices or every slice reports empty; the first non-empty slice returns
  ''' False.
  ''' </summary>
  Public Overrides Function empty() As Boolean
    On Error Resume Next
    _debug.assert(slices IsNot Nothing, "slices is nothing before check health")

    If slices.size > 0 Then
      For i As Integer = 0 To slices.size - 1
        If Not slices.at(i).empty Then Return False
      Next
      Return True
    Else
      Return True
    End If
  End Function
  ''' <summary>
  ''' cap is free space on the drive holding datapath minus reserveDiskSize (default 128 MiB),
  ''' floored at zero; for example 100 MiB free gives a negative difference and cap 0.
  ''' </summary>
  Public Overrides Function capacity(ByRef cap as ulong) as Boolean
    Dim root As String = Nothing
    root = config.parameter("stornode", "datapath", ".\data")

    Dim dstat As System.IO.DriveInfo = Nothing
    dstat = New System.IO.DriveInfo(System.IO.Path.GetPathRoot(System.IO.Path.GetFullPath(root)))

    If dstat Is Nothing Then
      raiseError("cannot get drive root from datapath " & root & ", check datapath setting.", errorHandle.errorType.fatalError, ChrW(0), False, 0)
      Return False
    End If

    Dim tmp as long
    tmp = CLng(dstat.AvailableFreeSpace - config.parameter("stornode", "reserveDiskSize", 134217728UL))
    If tmp > 0 Then
      cap = tmp
    Else
      cap = 0
    End If

    Return True
  End Function

  ''' <summary>
  ''' With the default of -1, the size is available physical memory divided by the slice count and
  ''' shifted right by 5 (divided by 32); for example 8 GiB over 16 slices gives 16 MiB, clamped to
  ''' 8 MiB.
  ''' </summary>
  Protected friend Overloads Sub initialSlice(byref slice as storoomc.storageInterface, Optional byval defaultMemoryBuffSize as long = -1)
    If defaultMemoryBuffSize = -1 Then defaultMemoryBuffSize = CLng(hardware.availablePhysicalMemory / slices.size) >> 5
    If defaultMemoryBuffSize < sliceBuffSizeLowerBound then
      defaultMemoryBuffSize = sliceBuffSizeLowerBound
    ElseIf defaultMemoryBuffSize > sliceBuffSizeUpperBound then
      defaultMemoryBuffSize = sliceBuffSizeUpperBound
    End If

    ' Both switches default to True when the config does not set them.
    config.getparameter("stornode", "enableStreamBuff", CType(slice, slice).enableStreamBuff, true)
    config.getparameter("stornode", "autodropDirtyData", CType(slice, slice).autodropDirtyData, True)

    Dim buffstr as String = Nothing
    Dim memBuffSize as Integer = 0
    ' A memoryBuffSize setting that parses as a base-10 integer wins; otherwise the computed
    ' default is applied.
    If config.getparameter("stornode", "memoryBuffSize", buffstr, "auto") AndAlso _
       convertor.convertor.toint32(buffstr, memBuffSize, 10) Then
      CType(slice, slice).memoryBuffSize = memBuffSize
    Else
      CType(slice, slice).memoryBuffSize = CInt(defaultMemoryBuffSize)
    End If
  End Sub


  ''' <summary>
  ''' Fatal errors are raised when the folder cannot be created, listed or opened, and False is
  ''' returned.
  ''' </summary>
  Public Overrides Function open() As Boolean
    On Error Resume Next

    Dim root As String = Nothing
    root = config.parameter("stornode", "datapath", ".\data")

    If Not System.IO.Directory.Exists(root) Then
      Dim di As System.IO.DirectoryInfo = Nothing
      di = System.IO.Directory.CreateDirectory(root)

      If di Is Nothing Then
        raiseError("cannot create directory " & root & ", slices will shutdown.", errorHandle.errorType.fatalError, ChrW(0), False, 0)
        Return False
      End If
    End If

    Dim flist() As String = Nothing
    flist = System.IO.Directory.GetFiles(root)

    If flist IsNot Nothing Then

      ' One slice per listed file at the same index; a null slot is filled or appended, an
      ' existing slice is reused.
      ' An existing slice keeps its own file, whatever order the folder lists them in; a file
      ' dropped on close, when its slice was empty, is listed again and made anew on open.
      For i As Integer = 0 To CInt(slices.size) - 1
        If slices.at(i) IsNot Nothing Then
          Dim f As String = IO.Path.Combine(root, IO.Path.GetFileName(CType(slices.at(i), slice).filename))
          Dim j As Integer = Array.IndexOf(flist, f)
          If j = -1 Then
            ReDim Preserve flist(flist.Length)
            j = flist.Length - 1
            flist(j) = f
          End If
          ' Moves a slice's file to the slice's own index; for example slice 0 holding b.dat with
          ' files listed as a.dat, b.dat swaps them to b.dat, a.dat.
          If j > i Then
            Dim t As String = flist(i) : flist(i) = flist(j) : flist(j) = t
          End If
        End If
      Next

      For i As Integer = 0 To flist.Length - 1
        If slices.at(i) Is Nothing Then
          If Not (slices.size > i) Then
            slices.push_back(New slice)
          Else
            slices.at(i) = New slice
          End If
        End If

        ' Each slice here gets memory divided by the number of files, not by the slice count,
        ' still clamped by initialSlice.
        initialSlice(slices.at(i), CLng(hardware.availablePhysicalMemory / flist.Length) >> 5)
      Next

      ' Each slice is opened with the file at the same index; a failure of the whole operation is
      ' fatal.
      If distrOperation(Of openInfo, String(), Boolean)(flist, False, AddressOf openInfo.createInfo, slices, Long.MaxValue) Then
        Return True
      Else
        raiseError("cannot finish distrOperation when open", errorHandle.errorType.fatalError, ChrW(0), False, 0)
        Return False
      End If
    Else
      raiseError("cannot list file from datapath " & root, errorHandle.errorType.fatalError, ChrW(0), False, 0)
      Return False
    End If
  End Function

  ''' <summary>
  ''' Capacity already has the reserve taken off, so comparing it to the reserve again marks the
  ''' node full below twice the reserve: 200 MiB free with 128 MiB reserve gives 72 MiB, which is
  ''' full.
  ''' </summary>
  Public overloads Overrides Function full() as Boolean
    dim avail as ULong
    If capacity(avail) = false then Return True

    If avail < config.parameter("stornode", "reserveDiskSize", 134217728UL) OrElse _
       config.parameter("stornode", "slicecount", 1024) <= slices.size Then
      Return True
    End If
    Return False
  End Function
  Public Overrides Function write(ByVal key As String, ByVal buff As bytes) As Boolean
   Return write(key, buff, Nothing)
  End Function

  ''' <summary>
  ''' Tries up to half the slice count random picks, 5 for 10 slices; with zero or one slice retry
  ''' starts at 0, so a new slice is made at once. The chosen slice is handed back through the ByRef
  ''' argument.
  ''' </summary>
  Protected Overrides Function write(ByVal key As String, ByVal buff As bytes, ByRef slice As storoomc.storageInterface) As Boolean
    Dim pos As Integer
    Dim retry As Integer = 0
    retry = slices.size \ 2

    ' The mutex covers the picks and a new slice until it is created and initialised, so no other
    ' writer reads the list while it grows or picks a slice that is not ready.
    _debug.assert(slicesmutex.WaitOne, "cannot lock slicesmutex when pick a slice.")
    Do While retry > 0
      pos = rnd(0, slices.size, True, True)
      slice = slices.at(pos)
      If slice IsNot Nothing AndAlso Not slice.full Then
        Exit Do
      End If
      retry -= 1
    Loop

    If (retry = 0) OrElse (slice Is Nothing) Then
      slices.push_back(New slice)
      pos = slices.size - 1
      slice = slices.at(pos)

      ' The new slice is created, then configured, then checked for room, all before the lock is
      ' released.
      _debug.assert(CType(slice, slice).create, "cannot create an empty slice")
      initialSlice(slice)
      _debug.assert(Not slice.full, "a new slice is full, configuration issue")
    End If
    slicesmutex.ReleaseMutex()

    ' The write runs after the lock is released, so writes to different slices do not wait on each
    ' other.
    If Not slice.write(key, buff) Then
      raiseError("cannot write data to a not full slice, key " & key & ", slice ID " & Convert.ToString(pos), errorHandle.errorType.error, ChrW(0), False, 0)
      Return False
    End If

    ' The cache is updated only after the slice accepts the data.
    cacheUpdater.write(Me, key, buff)
    Return True
  End Function

  Public Sub New()
  End Sub
End Class
