' Provides bit access on bytes, most significant bit first, plus bit readers and writers over a
' stream. Index 0 maps to bit value 128 and index 7 to bit value 1. bitreader pulls up to 4096
' bytes at a time into bs and walks them, using offset for the byte and inoffset for the bit
' within it. bitwriter fills bs the same way and writes it out when full, when flushed and when
' closed. setstream must attach a stream before read, seeknext or write is called.
Imports System.Runtime.CompilerServices

Public Module bithelper
  Public ReadOnly bitMasks As Byte() = {128, 64, 32, 16, 8, 4, 2, 1}
  ''' <summary>
  ''' Each entry is the complement of the matching bit mask, e.g. Not 32 = 223 (11011111), so
  ''' And-ing with it clears exactly that bit.
  ''' </summary>
  Public ReadOnly clearMasks As Byte() = {Not bitMasks(0), Not bitMasks(1), Not bitMasks(2), Not bitMasks(3), Not bitMasks(4), Not bitMasks(5), Not bitMasks(6), Not bitMasks(7)}
  ''' <summary>
  ''' get specified bit from a 8bit byte
  ''' </summary>
  Public Function getbit(ByVal b As Byte, ByVal index As Byte) As Boolean
    ' An index above 7 throws from the array access. Example: getbit(5, 5) tests 5 And 4 = 4, so
    ' it returns True.
    Return (b And bitMasks(index)) <> 0
  End Function
  Public Sub setbit(ByRef b As Byte, ByVal index As Byte, ByVal value As Boolean)
    If value Then
      b = b Or bitMasks(index)
    Else
      b = b And clearMasks(index)
    End If
  End Sub
End Module

Public Class bitreader
  Public Const bufflen As Integer = 4096
  Public Const retrytimes As Integer = 32
  Protected Friend input As System.IO.Stream
  Protected Friend offset As Integer
  Protected Friend bs As New bytes
  ''' <summary>
  ''' which bit is invalid in current byte
  ''' </summary>
  Protected Friend inoffset As Byte
  Protected Friend Sub reset()
    ' Setting offset and bs.size both to bufflen makes the first read see offset = bs.size and
    ' fill the buffer from the stream.
    offset = bufflen
    inoffset = 0
    bs.size = bufflen
  End Sub
  Public Function setstream(ByVal s As System.IO.Stream) As Boolean
    If s.CanRead Then
      input = s
      reset()
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' seek next bit
  ''' </summary>
  ''' <returns>-1:end of file, >=0 the distance to next valid bit</returns>
  Public Function seeknext(ByVal bit As Boolean) As Long
    assert(Not input Is Nothing, "must set a valid stream before seek")
    ' Counts the bits that differ from the wanted value; the matching bit itself is consumed.
    ' Example: bits 0,0,1 with bit = True return 2.
    Dim dist As Long = 0
    Dim b As Boolean = False
    If Not [read](b) Then
      Return -1
    End If
    While Not b = bit
      dist += 1
      If Not [read](b) Then
        Return -1
      End If
    End While
    Return dist
  End Function
  ''' <summary>
  ''' read next bit
  ''' </summary>
  Public Function [read](ByRef bit As Boolean) As Boolean
    assert(Not input Is Nothing, "must set a valid stream before seek")
    ' inoffset reaches 8 after the last bit of a byte, and the move to the next byte is deferred
    ' to the following call.
    If inoffset = 8 Then
      offset += 1
      inoffset = 0
    End If
    ' bs.size is set to the actual read length, so a short read also triggers a refill once it is
    ' used up.
    If offset = bs.size Then
      Dim readlen As Integer = streamhandle2.readstream(input, bs.data, , bufflen, retrytimes)
      ' Both 0 and -1 from readstream are treated as end of stream.
      If readlen = -1 OrElse readlen = 0 Then
        Return False
      Else
        offset = 0
        bs.size = readlen
      End If
    End If
    bit = bithelper.getbit(bs.at(offset), inoffset)
    inoffset += 1
    Return True
  End Function
End Class

Public Class bitwriter
  Public Const bufflen As Integer = 4096
  Public Const retrytimes As Integer = 32
  Protected Friend output As System.IO.Stream
  Protected Friend offset As Integer
  Protected Friend bs As New bytes
  ''' <summary>
  ''' which bit is invalid in current byte
  ''' </summary>
  Protected Friend inoffset As Byte
  Protected Friend Sub reset()
    ' Unlike the reader, the writer starts at byte 0, because nothing has to be fetched first.
    offset = 0
    inoffset = 0
    bs.size = bufflen
  End Sub
  Public Function setstream(ByVal s As System.IO.Stream) As Boolean
    If s.CanWrite Then
      output = s
      reset()
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' write next bit
  ''' </summary>
  Public Function write(ByVal bit As Boolean) As Boolean
    assert(Not output Is Nothing, "must set a valid stream before seek")
    If inoffset = 8 Then
      offset += 1
      inoffset = 0
    End If
    ' A full buffer is written out and then reused from byte 0. setbit sets or clears each bit
    ' explicitly, so old contents are overwritten bit by bit as new bits arrive.
    If offset = bufflen Then
      If streamhandle.writestream(output, bs.data, 0, bufflen, retrytimes) Then
        offset = 0
      Else
        Return False
      End If
    End If
    With bs
      Dim tmpb As Byte = .at(offset)
      bithelper.setbit(tmpb, inoffset, bit)
      .at(offset) = tmpb
    End With
    inoffset += 1
    Return True
  End Function
  Public Function flush() As Boolean
    ' Only the completed bytes 0 to offset-1 are written. Each attempt's exception is swallowed,
    ' up to retrytimes tries, and i = retrytimes afterwards means every attempt failed.
    If offset > 0 Then
      Dim i As Integer
      For i = 0 To retrytimes - 1
        Try
          '没有想到有什么办法把一个bytes类直接输入到stream里面, 与c++的不同
          output.Write(bs.data, 0, offset)
        Catch
          Continue For
        End Try
        Exit For
      Next
      If i = retrytimes Then
        Return False
      Else
        ' The partially filled byte moves to index 0 so that later writes continue in it.
        bs.at(0) = bs.at(offset)
        offset = 0
      End If
    End If
    output.Flush()
    Return True
  End Function
  Public Function close() As Boolean
    ' After flush, index 0 holds the byte in progress. That single byte is written as the final
    ' byte of output, and then the position resets.
    If Not flush() Then
      Return False
    End If
    Dim i As Integer
    For i = 0 To retrytimes - 1
      Try
        '没有想到有什么办法把一个bytes类直接输入到stream里面, 与c++的不同
        output.Write(bs.data, 0, 1)
      Catch
        Continue For
      End Try
      Exit For
    Next
    If i = retrytimes Then
      Return False
    Else
      offset = 0
      inoffset = 0
      output.Flush()
      Return True
    End If
  End Function
End Class
