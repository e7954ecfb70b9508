''' <summary>
''' Stream helpers built on one loop, `traversalstream`, which reads a stream in blocks of up to
''' 5120 bytes and passes each block, or a single fallback byte, to two caller delegates. It bounds
''' the loop by a byte length, a retry count and a time window. `syncstream` copies into another
''' stream through `syncstreamHandler`, and both `readstream` overloads collect the data into
''' memory. `streammove` reads a range and writes it back at another position in the same stream.
''' The -1 defaults are passed through unchanged, so each caller gets the same meanings as
''' `traversalstream`.
''' </summary>
Public Module streamhandle2

    Public Delegate Sub readsingleDelegate(ByVal d As Byte)
    Public Delegate Sub readmultiDelegate(ByVal d() As Byte, ByVal start As Long, ByVal count As Long)


    '********************************************************************************
    '
    '   traversal the stream char by characters, handling the char by handles
    '   
    '       if start is -1, means don't change the position of the stream.
    '       if length is -1, means read to end of the stream.
    '       if retrytimes is -1, means to use holdtime to control times of retry.
    '       if starttime if -1, means starttime begin with this function runtimes.
    '       if holdtime is -1, means retry forever until reach the impossible time.
    '
    '       return the length traversaled
    '
    '********************************************************************************
    Public Function traversalstream(ByVal s As IO.Stream, _
                                     ByVal readsingle As readsingleDelegate, _
                                     ByVal readmulti As readmultiDelegate, _
                                     Optional ByVal start As Long = -1, _
                                     Optional ByVal length As Long = -1, _
                                     Optional ByVal retrytimes As Integer = -1, _
                                     Optional ByVal starttime As Long = -1, _
                                     Optional ByVal holdtime As Long = maxInt64, _
                                     Optional ByVal sleeptime As Long = -1) As Long

' Any exception from the stream is skipped and the loop goes on with the next statement; one from
' a delegate, such as a failed write, ends the loop without counting those bytes.
On Error Resume Next

        If s Is Nothing OrElse s.CanRead = False Then
            _errorHandle.raiseError("input stream is nothing, or cannot read.")
            Return 0
        End If

        ' All time values are in milliseconds. The hold window is measured from this start time,
        ' and a caller may pass its own start so that several calls share one window.
        If starttime = -1 Then
            starttime = _time.ticksToMilliseconds(Now().Ticks())
        End If

        ' An unknown length on a seekable stream becomes the full stream length. On a non-seekable
        ' stream it stays -1, and only the retry count or the time limit ends the loop.
        If length = -1 AndAlso s.CanSeek Then length = s.Length()

        If start <> -1 Then
            If s.CanSeek Then
                s.Position = start
            Else
                _errorHandle.raiseError("cannot set position to a stream which cannot seak.")
            End If
        End If

        '     if holdtime is -1, retry forever until reach the impossible time. ( read all data from current stream )
        If retrytimes = -1 AndAlso sleeptime > 0 Then retrytimes = CInt(holdtime \ sleeptime)

        ' Streams without timeout support throw when `ReadTimeout` is set. `On Error Resume Next`
        ' skips that and the loop still runs.
        s.ReadTimeout = CInt(holdtime)
        If retrytimes < 0 Then retrytimes = defaultRetryTimes

        Dim b(5120 - 1) As Byte
        Dim b0 As Int32     '' b0 is a stream byte, -1 means error, other value is a data byte (Byte)
        Dim pos As UInt64 = 0
        Dim breadlen As Int64
        Dim readlen As Int64
        While True
            If length = -1 Then
                breadlen = b.Length

            Else
                ' The request is capped so the loop never reads past `length`. Example: length
                ' 12000 and pos 10240 give min(1760, 5120) = 1760.
                breadlen = CLng(min(length - pos, b.Length))
            End If

            readlen = 0
            ' `readlen` is zeroed first so that, if `Read` throws and is skipped, the previous
            ' block's count is not counted again.
            readlen = s.Read(b, 0, CInt(breadlen))
            If readlen > 0 Then
                Err.Clear()
                readmulti(b, 0, readlen)
                ' `Err` was cleared just before the delegate, so any nonzero number here comes
                ' from the delegate. The loop stops without adding these bytes to pos.
                If Err.Number <> 0 Then Exit While
                pos += readlen
            End If

            ' A short read falls back to one `ReadByte`. A -1 uses up one retry and sleeps when
            ' sleeptime is set; a real byte goes to `readsingle` and counts toward pos.
            If readlen < breadlen Then
                b0 = s.ReadByte

                If b0 = -1 Then    '' cannot read, perhaps the stream has no more bytes to read.
                    retrytimes = retrytimes - 1
                    If sleeptime > 0 Then sleep(CInt(sleeptime))
                Else
                    Err.Clear()
                    readsingle(CByte(b0))
                    If Err.Number <> 0 Then Exit While
                    pos += 1
                End If
            End If


            ' Keeps looping while retries remain, the target length is not reached and the window
            ' has not run out. Once pos equals length, the next pass asks for 0 bytes, skips the
            ' fallback and leaves here.
            If retrytimes > 0 AndAlso pos <> length AndAlso _
                 (_time.ticksToMilliseconds(Now().Ticks) - starttime) < holdtime Then
            Else
                Exit While
            End If
        End While


        ' The total number of bytes handed to the delegates, whether in blocks or as single bytes.
        Return pos
    End Function

    ''' <summary>
    ''' Returns the number of bytes copied. A write failure in the handler ends the copy at the last
    ''' complete block or byte.
    ''' </summary>
    Public Function syncstream(ByVal i As IO.Stream, ByVal o As IO.Stream, _
                                     Optional ByVal start As Long = -1, _
                                     Optional ByVal length As Long = -1, _
                                     Optional ByVal retrytimes As Integer = -1, _
                                     Optional ByVal starttime As Long = -1, _
                                     Optional ByVal holdtime As Long = maxInt64, _
                                     Optional ByVal sleeptime As Long = -1) As Long

        _debug.assert(o IsNot Nothing, "output stream is nothing.")
        _debug.assert(o.CanWrite, "output stream cannot write.")

        Dim echo As syncstreamHandler = Nothing
        echo = New syncstreamHandler(o)
        Return traversalstream(i, AddressOf echo.writebyte, AddressOf echo.write, _
                                start, length, retrytimes, starttime, holdtime, sleeptime)
    End Function

    ''' <summary>
    ''' Adapts an output stream to the two delegate shapes `traversalstream` calls. The Long offset
    ''' and count are narrowed with `CInt`, which is enough for blocks of at most 5120 bytes.
    ''' </summary>
    Friend Class syncstreamHandler

        Public o As IO.Stream
        Public Sub writebyte(ByVal b As Byte)
            _debug.assert(o IsNot Nothing, "output stream is nothing before write.")
            _debug.assert(o.CanWrite, "output stream cannot write.")

            o.WriteByte(b)
        End Sub

        Public Sub write(ByVal d() As Byte, ByVal start As Long, ByVal count As Long)
            _debug.assert(o IsNot Nothing, "output stream is nothing before write.")
            _debug.assert(o.CanWrite, "output stream cannot write.")

            o.Write(d, CInt(start), CInt(count))
        End Sub

        Public Sub New(ByVal s As IO.Stream)

            o = s
        End Sub
    End Class


    ''' <summary> read a buffer data from a stream. </summary>
    '''<returns>返回值和buff中的字节数应该是相同的</returns>
    Public Function readstream(ByRef s As IO.Stream, ByRef d() As Byte, _
                                    Optional ByVal start As Long = -1, _
                                    Optional ByVal length As Long = -1, _
                                    Optional ByVal retrytimes As Integer = -1, _
                                    Optional ByVal starttime As Long = -1, _
                                    Optional ByVal holdtime As Long = maxInt64, _
                                    Optional ByVal sleeptime As Long = -1) As Long
        ' Reads through the `bytes` overload and hands back its underlying array. `d` is replaced
        ' rather than filled in place.
        Dim buff As bytes = Nothing
        readstream = readstream(s, buff, start, length, retrytimes, starttime, holdtime, sleeptime)

        _debug.assert(buff IsNot Nothing, "buff is nothing after readstream.")

        d = buff.data
    End Function


    Public Function readstream(ByRef s As IO.Stream, ByRef buff As bytes, _
                                Optional ByVal start As Long = -1, _
                                Optional ByVal length As Long = -1, _
                                Optional ByVal retrytimes As Integer = -1, _
                                Optional ByVal starttime As Long = -1, _
                                Optional ByVal holdtime As Long = maxInt64, _
                                Optional ByVal sleeptime As Long = -1) As Long

        Dim b As std.vector(Of Byte) = Nothing
        b = New std.vector(Of Byte)
        ' Both lambdas append to the same vector, so blocks and single fallback bytes keep their
        ' stream order.
        readstream = traversalstream(s, Sub(value As Byte) b.push_back(value), Sub(data() As Byte, dataStart As Long, dataCount As Long) b.push_back(data, dataStart, dataCount), _
                                start, length, retrytimes, starttime, holdtime, sleeptime)

        ' An existing `buff` is cleared and then refilled, so earlier contents never mix with the
        ' new data.
        If buff Is Nothing Then buff = New bytes Else buff.clear()
        buff = buff + b.dataSeries


        b.clear()
    End Function

    ''' <summary>
    ''' Reads the whole range into memory before writing any of it, so a source and destination that
    ''' overlap do not overwrite unread data. The retry count and hold time are split in half
    ''' between the read and the write: retrytimes 10 gives 5 each and holdtime 8000 gives 4000
    ''' each, while a retrytimes of -1 stays -1. Returns the byte count read, or -1 if the write
    ''' fails.
    ''' </summary>
    Public Function streammove(ByVal s As IO.Stream, ByVal origStart As Long, _
                                ByVal destStart As Long, _
                                ByVal length As Long, Optional ByVal retrytimes As Integer = -1, _
                                    Optional ByVal starttime As Long = -1, _
                                    Optional ByVal holdtime As Long = maxInt64, _
                                    Optional ByVal sleeptime As Long = -1) As Long

        _debug.assert(s IsNot Nothing, "input stream is nothing.")
        _debug.assert(s.CanRead(), "input stream cannot read.")
        _debug.assert(s.CanWrite(), "input stream cannot write.")
        _debug.assert(s.CanSeek(), "input stream cannot seak.")

        Dim buf As bytes = Nothing

        streammove = readstream(s, buf, origStart, length, CInt(ifoper(Of Long)(retrytimes = -1, -1, retrytimes >> 1)), starttime, holdtime >> 1, sleeptime)
        ' The read left the position at the end of the source range, so the write position must be
        ' set explicitly.
        s.Position = destStart
        If Not writestream(s, buf, 0, CInt(streammove), CInt(ifoper(Of Long)(retrytimes = -1, -1, retrytimes >> 1)), starttime, holdtime >> 1, sleeptime) Then streammove = -1

        buf.clear()
    End Function
End Module
