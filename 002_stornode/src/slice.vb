' Stores key/value pairs in one data file: a version string, then records that each hold the key
' as BinaryWriter writes a string, a 64-bit value length and the value bytes. An in-memory map
' from each key to its record offsets is built by scanning the file in openImpl, and read, write
' and delete then jump straight to a record. Because of this, every change that moves bytes in the
' file must also shift the offsets held in the map. The lifecycle and data calls take the mutex
' and then run the Impl routines, which take no lock of their own. open or create must succeed
' before the data calls pass the health check, and closing a slice that holds no keys deletes its
' file.
Option Explicit On

Imports System
Imports System.IO
Imports System.Threading

Imports Microsoft.VisualBasic

Imports storoomc
Imports std
Imports base
Imports common
Imports encoding
Imports nettalk


''' <summary>
''' Implements storageInterface over a single file; the private methods ending in 2 only map
''' interface members onto the Protected Friend ones.
''' </summary>
Public Class slice

  Implements storageInterface


  ''' <summary>
  ''' Written as the first string of every file made by createImpl.
  ''' </summary>
  Public Const version As String = "0"

  ''' <summary>
  ''' supportVersion accepts a file's version only when, compared as a string, it lies between
  ''' minSupportVersion and this value.
  ''' </summary>
  Public Const maxSupportVersion As String = "0"

  Public Const minSupportVersion As String = "0"

  ''' <summary>
  ''' When false, each change is flushed from the FileStream to disk at once; when true the
  ''' FileStream may hold it in its buffer.
  ''' </summary>
  Public enableStreamBuff As Boolean = true

  ''' <summary>
  ''' When true, openImpl cuts the file back to the start of a record whose value runs past the end
  ''' of the file.
  ''' </summary>
  Public autodropDirtyData As Boolean = true

  Public memoryBuffSize As Integer = 16384

  ''' <summary>
  ''' Offsets here must match the file, so any move of bytes in the file has to adjust the entries
  ''' of the records after the moved point.
  ''' </summary>
  Protected Friend atoms As map(Of String, atom) = nothing

  Protected Friend filename As String = nothing

  Protected Friend stream As FileStream = nothing

  Protected Friend writer As BinaryWriter = nothing

  Protected Friend reader As BinaryReader = nothing

  ''' <summary>
  ''' Unnamed mutex that serialises use of the stream and atoms within this process.
  ''' </summary>
  Protected Friend lock As Mutex = nothing

  ''' <summary>
  ''' Tries to recover a slice that is down by reopening it. It returns true only when the slice was
  ''' unhealthy and is healthy after open; a slice that was already healthy, or one that open cannot
  ''' repair, gives false.
  ''' </summary>
  Protected Friend Function heartbeat() As Boolean

    If health() = false AndAlso open() AndAlso health() Then
      raiseError("return normal after re-open.", errorHandle.errorType.information, Nothing, False, 0)
      Return true
    Else
      Return false
    End If

  End Function


  ''' <summary>
  ''' Uses the quiet health check first, so a closed slice never counts as empty; closeImpl relies
  ''' on this when it decides whether to delete the file.
  ''' </summary>
  Protected Friend Function empty() As Boolean

    Return healthImpl(false) AndAlso atoms.size() = 0
  
  End Function

  Private Function empty2() As Boolean Implements storageInterface.empty

    Return empty()

  End Function

  ''' <summary>
  ''' Closes without retiring, so closeImpl does not call back here, then deletes the file. By
  ''' default it reopens, and openImpl then creates a new file holding only the version header. On
  ''' Error Resume Next skips errors, so a failed delete still goes on to the reopen.
  ''' </summary>
  Protected Friend Function retireImpl(Optional ByVal reopen As Boolean = true) As Boolean
   
    On Error Resume Next
    closeImpl(false)
    IO.File.Delete(filename)
    If reopen Then
      Return openImpl()
    Else
      Return true
    End If
    
  End Function

  Protected Friend Function retire() As Boolean
    
    assert(lock.WaitOne = true, "cannot lock mutex when retire")
    
    Dim r As Boolean = retireImpl()
    
    lock.releaseMutex()
  
    Return r

  End Function
 
  Private Function retire2() As Boolean Implements storageInterface.retire
    
    Return retire()

  End Function

  ''' <summary>
  ''' Rebuilds the slice from its file. ReadWrite access with FileShare.Read keeps other handles
  ''' from writing the file while it is open.
  ''' </summary>
  Protected Friend Function openImpl() As Boolean
    
    On Error Resume Next

    Dim x As ULong

    ' Clears any earlier index and closes old streams, so the scan starts from an empty map.
    closeImpl(false)

    If IO.File.Exists(filename) = False Then
      If createImpl() = false Then
        raiseError("cannot create slice with filename " & filename, errorHandle.errorType.system, Nothing, False, 0)
        Return false
      End If
    End If

    stream = New FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
   
    reader = New BinaryReader(stream, encoding.utf8())

    If reader Is nothing Then
      raiseError("cannot read file " & filename, errorHandle.errorType.exclamation, Nothing, False, 0)
      Return false
    End If

    Dim v As String = nothing

    ' The first string in the file is the version written by createImpl.
    If binaryReaderHelper.readString(reader, v, False) = false Then
      
      raiseError("cannot get version info from file " & filename & ", invalid or unsupported slice file", errorHandle.errorType.exclamation, Nothing, False, 0)
      
      GoTo failed

    End If

    If supportVersion(v) = false Then

      raiseError("not supported version " & v, errorHandle.errorType.exclamation, Nothing, False, 0)
      
      GoTo failed

    End If
    
    ' keystart tracks where the next record begins, so a damaged record can be cut off at its own
    ' start.
    Dim keystart As ULong = CULng(reader.BaseStream.Position)

    ' The scan ends when no further key string can be read, such as at the end of the file.
    While binaryReaderHelper.readString(reader, v, False)

      Dim key As String = v

      If (binaryReaderHelper.readUInt64(reader, x, False) = false) Then
        
        raiseError("cannot get value length info from file " & filename & ", invalid slice file", errorHandle.errorType.exclamation, Nothing, False, 0)
        
        GoTo failed

      End If

      ' A key must appear only once, because writeImpl refuses keys it already has and appendImpl
      ' rewrites a record in place.
      assert(atoms.find(key) = atoms.end, "found an existing key from atoms")

      ' Indexing the map creates the entry, which the copies below then fill.
      Dim a As atom = atoms.data(key)
      copy(a.key, key)
      copy(a.valuelength, x)
      ' The reader has consumed the key and the length, so the current position is where the value
      ' bytes begin.
      copy(a.valuestart, CULng(reader.BaseStream.Position))
      copy(a.keystart, keystart)

      '检查内容是否完整，不完整则删除数据文件的脏数据
      If reader.BaseStream.Position + x > reader.BaseStream.Length Then

        ' Example: a value starting at 100 with length 50 in a 120-byte file fails this test. Its
        ' key is removed and, with autodropDirtyData on, the file is cut to that record's
        ' keystart, so the next write appends after the last whole record.
        raiseError("not enough data from file " & filename & ", invalid slice file, ignore following data.", errorHandle.errorType.exclamation, Nothing, False, 0)
        assert(atoms.erase(key), "atoms.erase(key) returns false.")

        If Me.autodropDirtyData Then
          raiseError("auto delete dirty data.", errorHandle.errorType.system, Nothing, False, 0)
          stream.SetLength(CLng(keystart))
          If Me.enableStreamBuff = false Then
            stream.Flush()
          End If
        End If

        ' Stops at the first damaged record, so no bytes after it are ever indexed.
        Exit While

      Else
        
        ' Skips the value without reading it; only offsets are kept in memory.
        reader.BaseStream.Position += x

      End If

      keystart = CULng(reader.BaseStream.Position)

    End While

    ' The writer shares the stream with the reader, so both move the same position; each write
    ' sets the position it needs first.
    writer = New BinaryWriter(stream, encoding.utf8())

    Return true

failed:

    ' Closes the streams and clears the map without deleting the file, so a failed open leaves the
    ' slice unhealthy instead of half open.
    closeImpl()

    Return false
    
  End Function

  ''' <summary>
  ''' Trims blanks and compares as strings against the supported range. With both bounds "0", only
  ''' "0" passes, while "1" fails because it is greater than the maximum.
  ''' </summary>
  Public Shared Function supportVersion(ByVal v As String) As Boolean

    Call stringUtils.kickLeftRightBlank(v)
    
    Return v <= maxSupportVersion AndAlso v >= minSupportVersion

  End Function

  ''' <summary>
  ''' Relative names go under the stornode datapath setting, which defaults to .\data; rooted paths
  ''' are used as given.
  ''' </summary>
  Protected Friend Shared Function combineDataFile(ByVal f As String) As String

    If IO.Path.isPathRooted(f) Then

      Return f

    Else

      Return IO.Path.combine(config.parameter("stornode", "datapath", ".\data"), f)

    End If

  End Function

  Public Function open() As Boolean Implements storageInterface.open
    
    assert(lock.WaitOne = true, "cannot lock mutex when open")

    Dim b As Boolean = openImpl()

    lock.releaseMutex()

    Return b

  End Function

  ''' <summary>
  ''' Sets filename before taking the lock; relative names are resolved through combineDataFile.
  ''' </summary>
  Public Function open(ByVal f As String) As Boolean

    Me.filename = combineDataFile(f)

    Return open()

  End Function

  ''' <summary>
  ''' Creates or overwrites the file at filename and writes only the version header, which gives an
  ''' empty slice that openImpl can scan.
  ''' </summary>
  Protected Friend Function createImpl() As Boolean
    
    Dim w As BinaryWriter = nothing
    w = New BinaryWriter(IO.File.Create(filename), encoding.utf8())

    assert(w IsNot nothing, "cannot create file " & filename & ", BinaryWriter instance is nothing")

    w.Write(version)

    closestream(w)

    Return true

  End Function

  ''' <summary>
  ''' Will not overwrite a file: when the resolved name already exists, it retries with a fresh GUID
  ''' name until it finds a free one, then creates that file.
  ''' </summary>
  Protected Friend Function createImpl(ByVal f As String) As Boolean
        
    On Error Resume Next

    Me.filename = combineDataFile(f)

    If IO.File.Exists(Me.filename) Then

      raiseError("congratulations, the guid points to an existing file ... try to set another filename.", errorHandle.errorType.warning, Nothing, False, 0)

      Return createImpl(base.createGUID())
    
    Else

      Return createImpl()

    End If
    
  End Function

  ''' <summary>
  ''' Makes a new data file and opens it. A filename that is already set is kept unless that file
  ''' exists; otherwise the name is a new GUID under the data path.
  ''' </summary>
  Public Function create() As Boolean
       
    assert(lock.WaitOne = true, "cannot lock mutex when create")

    Dim r As Boolean = false

    If stringUtils.isemptystring(me.filename) = false Then

      ' The name already holds the data path; a full path keeps combineDataFile from adding it again.
      r = createImpl(IO.Path.GetFullPath(me.filename))

    Else

      r = createImpl(base.createGUID())

    End If
  
    ' Opening straight after creation indexes the empty file and makes the slice healthy for
    ' writes.
    If r Then r = openImpl()

    lock.releaseMutex()

    Return r

  End Function

  ''' <summary>
  ''' With retireIfEmpty, an open slice with no keys also has its file deleted. retireImpl(false)
  ''' calls back here with false, so the recursion stops after one level.
  ''' </summary>
  Protected Sub closeImpl(Optional ByVal retireIfEmpty As Boolean = false)

    If CBool(retireIfEmpty) AndAlso empty() AndAlso retireImpl(false) = False Then
      raiseError("cannot retire empty slice, filename " & filename, errorHandle.errorType.system, Nothing, False, 0)
    End If

    atoms.clear()

    ' The writer and reader wrap the stream, so they are closed before the stream itself.
    closestream(writer)
    closestream(reader)
    closestream(stream)

  End Sub

  ''' <summary>
  ''' Only an open slice is closed, and the result is always true; closing deletes the file of an
  ''' empty slice.
  ''' </summary>
  Public Function close() As Boolean Implements storageInterface.close

    If healthImpl(false) Then
     
      assert(lock.WaitOne = true, "cannot lock mutex when close")

      closeImpl(true)

      lock.releaseMutex()

    End If

    Return true

  End Function

  ''' <summary>
  ''' The map and mutex exist from construction, but the slice stays unhealthy until open or create
  ''' sets a filename and a stream.
  ''' </summary>
  Public Sub New()

    atoms = new map(Of String, atom)
    lock = new Mutex()

  End Sub

  '从 slice 中读取某个 key 对应的值
  Public Function read(ByVal key As String , byref buff As bytes) As Boolean Implements storageInterface.read

    ' Checks health before the lock, then clears or creates buff, so a missing key returns an
    ' empty buffer.
    On Error Resume Next

    If health() = False Then

      raiseError("cannot read before slice is health.", errorHandle.errorType.system, Nothing, False, 0)

      Return False

    End If

    If buff Is nothing Then
      buff = new bytes()
    Else
      buff.clear()
    End If

    assert(lock.waitOne() = true, "cannot lock mutex when read")

    Dim i As map(Of String, atom).iterator = atoms.find(key)

    If i = atoms.end() Then

      lock.releaseMutex()

      Return False

    End If

    Dim a As atom = (+i).second

    stream.Seek(0,System.IO.SeekOrigin.Begin)

    ' Sizes the buffer to the stored length and reads the value in one Read call from its offset;
    ' a short read returns false and leaves the partial bytes in buff.
    buff.size = cLng(a.valuelength)

    stream.Position = cLng(a.valuestart)

    Dim s As Integer = stream.Read(buff.data,0,a.valuelength)

    If s <> a.valuelength Then

      raiseError("cannot read enough value from file " & filename & ", invalid slice file", errorHandle.errorType.exclamation, Nothing, False, 0)

      lock.releaseMutex()

      Return false

    End If

    lock.releaseMutex()

    Return true
  
  End Function

  '向 slice 写入 key/value
  Public Function write(ByVal key As String, ByVal buff As bytes) As Boolean Implements storageInterface.write

    On Error Resume Next

    If health() = False Then

      raiseError("cannot write before slice is health.", errorHandle.errorType.system, Nothing, False, 0)

      Return False

    End If

    ' A full slice turns away both new keys and appends to existing keys.
    If full() Then

      raiseError("cannot write when slice is full.", errorHandle.errorType.system, Nothing, False, 0)

      return false

    End If

    Dim b As Boolean = false
    Dim a As atom = nothing

    assert(lock.waitOne() = true, "cannot lock mutex when write.")

    ' An existing key gets the new bytes added to the end of its value; any other key gets a new
    ' record at the end of the file.
    If seekImpl(key, a) Then

      b = appendImpl(key, buff, a)

    Else

      b = writeImpl(key, buff)
 
    End If

    lock.releaseMutex()

    Return b

  End Function

  ''' <summary>
  ''' Adds a record at the end of the file and indexes it while the caller holds the lock. Example:
  ''' in a 40-byte file, the key "ab" (3 bytes with its length prefix) gives keystart 40 and
  ''' valuestart 51, after the 8-byte length.
  ''' </summary>
  Protected Function writeImpl(ByVal key As String, ByVal buff As bytes) As Boolean

    On Error Resume Next

    assert(stream IsNot nothing, "cannot access file " & filename)

    If buff Is Nothing Then
      
      raiseError("buff is nothing when write", errorHandle.errorType.exclamation, Nothing, False, 0)
          
      Return False

    End If

    Dim i As map(Of String, atom).node = atoms.find(key)

    If i = atoms.end Then

      assert(writer IsNot nothing, "cannot write file " & filename)

      '创建一个新的首部
      Dim h As atom = nothing
      ' The map entry exists before the bytes are written, so a failure below has to erase it
      ' again.
      h = atoms.data(key)
      copy(h.key, key)
      h.valuelength = CULng(buff.size)

      writer.BaseStream.Position = writer.BaseStream.Length

      h.keystart = CULng(writer.BaseStream.Position)

      writer.Write(key)
      writer.Write(CULng(buff.size))

      h.valuestart = CULng(writer.BaseStream.Position)

      writer.Write(buff.data)

      ' Moves BinaryWriter output into the FileStream; the stream flush below takes it on to disk.
      writer.Flush()

      '如果不允许内存缓冲，则立刻写入文件
      If Me.enableStreamBuff = false Then
        stream.Flush()
      End If

      ' A failed write, such as on a full disk, leaves no record: the key is dropped and the file
      ' cut back to where the record began.
      If Err.Number <> 0 Then
        atoms.erase(key)
        writer.BaseStream.SetLength(CLng(h.keystart))
        Return False
      End If

      Return true

    Else

      raiseError("existing key in slice, key = " & key, errorHandle.errorType.exclamation, Nothing, False, 0)

      Return False

    End If

  End Function

  ''' <summary>
  ''' Grows an existing value in place while the caller holds the lock. It reads the old value,
  ''' shifts every byte after the record forward by the appended length, moves the offsets of later
  ''' records by the same amount, then rewrites the header and the joined value at keystart. The key
  ''' is unchanged, so the header keeps its size and valuestart stays where it is.
  ''' </summary>
  Protected Function appendImpl(ByVal key As String, ByVal buff As bytes, Optional ByVal atom As atom = nothing) As Boolean

    On Error Resume Next

    assert(stream IsNot nothing, "cannot access file " & filename)

    If atom Is nothing  AndAlso seekImpl(key, atom) = False Then

      Return false

    End If

    If buff Is Nothing Then

      raiseError("buff is nothing when append", errorHandle.errorType.exclamation, Nothing, False, 0)
        
      Return False

    End If

    ' Example: valuestart 9 and valuelength 10 give newstart 19. Appending 5 bytes to a 40-byte
    ' file moves the 21 bytes at 19 to 24, adds 5 to the offsets of every later record, and leaves
    ' a 15-byte value at 9.
    Dim newstart As ULong = atom.valuestart + atom.valuelength

    If stream.length < newstart Then

      raiseError("cannot get enough data from slice " & filename & ", invalid slice file", errorHandle.errorType.exclamation, Nothing, False, 0)

      Return False

    Else

      '替换
      Dim tmp As bytes = nothing

      tmp = new bytes()
      tmp.size = CLng(atom.valuelength)

      stream.Position = CLng(atom.valuestart)
      If stream.read(tmp.data, 0, atom.valuelength) < atom.valuelength Then
        
        raiseError("cannot read enough data from stream " & filename & ", invalid slice file.", errorHandle.errorType.exclamation, Nothing, False, 0)
        
        Return false

      End If

      ' Reading the old value leaves the position at its end, which is newstart.
      assert(stream.Position = newstart, "stream.Position <> movestart")
           
      tmp += buff

      ' The length is raised only after the old bytes have been read with the old length.
      atom.valuelength += buff.size

      '为了后面的key/value的一致性，需要将后面的数据都前移
      If stream.length > newstart Then
       
        Dim movecount As ULong = stream.length - newstart
               
        If movecount <> streammove(stream, CLng(newstart), CLng(newstart + buff.size), CLng(movecount), -1, -1, Long.MaxValue, -1) Then

          raiseError("cannot move enough data from stream " & filename & ", invalid slice file.", errorHandle.errorType.exclamation, Nothing, False, 0)
          
          Return false          

        End If

        Dim i As map(Of String, atom).iterator = nothing

        i = atoms.begin()

        While i <> atoms.end

          Dim x As atom = (+i).second
          ' Only records that begin further on in the file than this one are moved.
          If x.keystart > atom.keystart Then
            x.keystart += buff.size
            x.valuestart += buff.size
          End If
          x = Nothing

          i += 1

        End While

      End If

      assert(writer IsNot Nothing, "cannot write file " & filename)
      
      ' The joined value is written in full, which covers both the old bytes and the gap that the
      ' move opened.
      writer.BaseStream.Position = CLng(atom.keystart)
      writer.Write(key)
      writer.Write(CULng(atom.valuelength))
      writer.Write(tmp.data)

      writer.Flush()

      '如果不允许内存缓冲，则立刻写入文件
      If Me.enableStreamBuff = false Then
        stream.Flush()
      End If

      tmp.clear()

      ' On Error Resume Next skips errors, so the result reports whether one was recorded during
      ' the call.
      Return Err.Number = 0

    End If

  End Function

  '删除 slice 中 key 对应的 key/value 数据对
  Public Function delete(ByVal key As String) As Boolean Implements storageInterface.delete

    ' Checks health before the lock; a missing key returns false and changes nothing.
    On Error Resume Next

    If health() = False Then

      raiseError("cannot delete when slice is not health", errorHandle.errorType.system, Nothing, False, 0)

      Return False

    End If

    assert(lock.waitOne() = true, "cannot lock mutex when delete")

    Dim i As map(Of String, atom).iterator = atoms.find(key)

    If i = atoms.end() Then

      lock.releaseMutex()

      Return False

    End If

    Dim a As atom = Nothing
    a = (+i).second

    Dim valueEnd As ULong = CULng(a.valuestart + a.valuelength)
    ' Counts the whole record, header plus value. For example, keystart 50, valuestart 61 and
    ' valuelength 20 give valueEnd 81 and size 31.
    Dim size As ULong = CULng(a.valuelength + a.valuestart - a.keystart)

    Dim r As Boolean
    
    If stream.Length > valueEnd Then

      Dim movecount As ULong = CULng(stream.Length - valueEnd)
       
      ' Later records are moved back over the deleted one, starting at its keystart, so the file
      ' stays a run of whole records.
      If movecount <> streammove(stream, CLng(valueEnd), CLng(a.keystart), movecount, -1, -1, Long.MaxValue, -1) Then

        raiseError("cannot move enough data from stream " & filename & ", invalid slice file.", errorHandle.errorType.exclamation, Nothing, False, 0)
      
        r = false

      Else

        '内存中修改
        Dim x As map(Of String, atom).iterator =  Nothing
        ' Saved before the loop, because the loop reuses a for each entry.
        Dim deletedKeystart As ULong = a.keystart
        x = atoms.begin

        While x <> atoms.end

          a = (+x).second
          ' Example: with size 31, a record at keystart 81 moves to 50, and its valuestart drops
          ' by 31 as well.
          If a.keystart > deletedKeystart Then
            a.keystart -= size
            a.valuestart -= size
          End If

          x += 1

        End While

        r = True

      End If

    Else

      ' No bytes follow the record: either it ends the file exactly and only the truncation below
      ' is needed, or the file is shorter than the index expects.
      If stream.length < valueEnd Then

        raiseError("cannot get enough data from slice " & filename & ", invalid slice file", errorHandle.errorType.exclamation, Nothing, False, 0)
      
        r = false

      Else

        r = true

      End If

    End If

    ' Runs after every branch above and cuts the record's size from the end of the file.
    stream.SetLength(CLng(stream.Length - size))

    If Me.enableStreamBuff = false Then
      stream.Flush()
    End If

    'key/value 相应改变，删除 key/value 在内存地址中的索引
    atoms.erase(i)

    lock.releaseMutex()

    Return r

  End Function

  ''' <summary>
  ''' Looks up a key with no lock or health check of its own. The atom comes back by reference and
  ''' is Nothing on a miss, so the result and the ByRef value always agree.
  ''' </summary>
  Protected Function seekImpl(ByVal key As String, byref atom As atom) As Boolean

    Dim i As map(Of String, atom).iterator = Nothing

    i = atoms.find(key)

    If i <> atoms.end Then
      atom = (+i).second
    Else
      atom = nothing
    End If

    Return atom IsNot nothing

  End Function

  '检查指定的 key 的 value 是否存在
  Public Function seek(ByVal key As String) As Boolean Implements storageInterface.seek

    If health() = False Then

      raiseError("cannot check existing before slice is health.", errorHandle.errorType.system, Nothing, False, 0)

      Return false

    End If

    assert(lock.waitOne() = true, "cannot lock mutex when seek")
    
    ' Passing Nothing throws the atom away; only whether the key is present is reported.
    Dim b As Boolean = seekImpl(key, nothing)

    lock.releaseMutex()

    Return b

  End Function

  '检查 slice 是否爆满
  Public Function full() As Boolean Implements storageInterface.full

    ' Reports full when the key count reaches the stornode atomcount setting (default 8192) or the
    ' file size on disk reaches slicesize (default 134217728 bytes). An unhealthy slice is
    ' reported as not full after an error is raised.
    On Error Resume Next

    If Not health() Then

      raiseError("cannot check full status before slice is health.", errorHandle.errorType.system, Nothing, False, 0)

      Return False

    End If

    Dim i As FileInfo = Nothing

    i = new FileInfo(filename)

    assert(i IsNot Nothing, "cannot get fileinfo from file " & filename)
    Return (atoms.size() >= config.parameter("stornode", "atomcount", 8192)) OrElse (i.Length >= config.parameter("stornode", "slicesize", 134217728ul))

  End Function

  '列出 slice 中的所有 key
  Public Function list(byref keys As vector(Of String)) As Boolean Implements storageInterface.list

    ' keys is cleared or created first, so it ends up holding only this slice's keys, in the map's
    ' iteration order.
    On Error Resume Next

    If health() = False Then

      raiseError("cannot list before before slice is health.", errorHandle.errorType.system, Nothing, False, 0)

      Return false

    End If

    If keys Is Nothing Then
       keys = new vector(Of String)()
    Else
      keys.clear()
    End If

    assert(lock.waitOne() = true, "cannot lock mutex when list")

    Dim i As map(Of String, atom).iterator = Nothing
     
    i = atoms.begin()

    While i <> atoms.end

      keys.push_back((+i).first)
      i += 1

    End While

    lock.releaseMutex()

    Return true

  End Function

  ''' <summary>
  ''' A slice is healthy when it has an index, a filename and an open stream that can read, write
  ''' and seek; the first check that fails returns at once. Passing false keeps it silent, which is
  ''' how empty and close test the state without raising errors.
  ''' </summary>
  Protected Function healthImpl(Optional ByVal needDetailedMessage As Boolean = true) As Boolean

    If atoms Is Nothing Then
      If CBool(needDetailedMessage) Then raiseError("atoms is nothing when check health.", errorHandle.errorType.system, Nothing, False, 0)
      Return False
    End If

    If stringUtils.isemptystring(filename) Then
      If CBool(needDetailedMessage) Then raiseError("filename is empty string when check health.", errorHandle.errorType.system, Nothing, False, 0)
      Return False
    End If

    If stream Is Nothing Then
      If CBool(needDetailedMessage) Then raiseError("stream is nothing when check health.", errorHandle.errorType.system, Nothing, False, 0)
      Return False
    End If

    If stream.CanRead = False Then
      If CBool(needDetailedMessage) Then raiseError("stream cannot read when check health.", errorHandle.errorType.system, Nothing, False, 0)
      Return False
    End If

    If stream.CanWrite = False Then
      If CBool(needDetailedMessage) Then raiseError("stream cannot write when check health.", errorHandle.errorType.system, Nothing, False, 0)
      Return False
    End If

    If stream.CanSeek = False Then
      If CBool(needDetailedMessage) Then raiseError("stream cannot seek when check health.", errorHandle.errorType.system, Nothing, False, 0)
      Return False
    End If

    Return true

  End Function

  '检查 slice 是否处于健康状态
  Public Function health() As Boolean Implements storageInterface.health

    Return healthImpl()
    
  End Function

  ''' <summary>
  ''' The assertion here always fails; a stored value grows through write, which appends to an
  ''' existing key.
  ''' </summary>
  Public Function modify(ByVal key As String, ByVal buff As bytes) As Boolean Implements storageInterface.modify

    assert(False, "do not support modify in one slice.")

  End Function

  Public Function capacity(ByRef cap As ULong) As Boolean Implements storageInterface.capacity

    ' Capacity of a single slice is not answered here; the assertion always fails.
    assert(false, "do not support capacity check to single slice.")

  End Function

  Public Function status(ByRef allSlicesCount As ULong, ByRef unhealthSlicesCount As ULong) As Boolean Implements storageInterface.status

    '单个 slice 的 status 检查应该已 nettalk 中相应的服务实体来做
    assert(false, "do not support status check to single slice.")

  End Function

  ''' <summary>
  ''' Sums only the value lengths in the index, leaving out headers and the version string, so the
  ''' result is smaller than the file size. There is no health check, and a closed slice has an
  ''' empty index, so it gives 0.
  ''' </summary>
  Public Function valuesize(byref size As ULong) As Boolean Implements storageInterface.valuesize

    size = 0

    assert(lock.waitOne() = true, "cannot lock mutex when list")

    Dim i As map(Of String, atom).iterator = nothing
     
    i = atoms.begin()

    While i <> atoms.end

      size += (+i).second.valuelength
      i += 1

    End While

    lock.releaseMutex()

    Return true

  End Function

  ''' <summary>
  ''' Gives the stored length of a key's value; when the key is absent, size is left unchanged and
  ''' the result is false.
  ''' </summary>
  Public Function sizeof(ByVal key As String, ByRef size As ULong) As Boolean Implements storageInterface.sizeof

    Dim b As Boolean = false
    Dim a As atom = nothing
    
    assert(lock.waitOne() = true, "cannot lock mutex when write.")

    If seekImpl(key, a) Then
      
      size = a.valuelength
      b =  True

    End If

    lock.releaseMutex()

    Return b

  End Function

  ''' <summary>
  ''' Index entry for one record: keystart is where the key header begins, valuestart is where the
  ''' value bytes begin after the 64-bit length, and valuelength is their count. delete and
  ''' appendImpl use keystart to tell which records lie after a change.
  ''' </summary>
  Protected Friend Class atom

    Protected Friend keystart As ULong = 0

    Protected Friend key As String = Nothing

    Protected Friend valuelength As ULong = 0

    Protected Friend valuestart As ULong = 0

  End Class

End Class
