' Reads from a TextReader until a delimiter appears and returns the text before it, optionally
' including the delimiter. Characters read past the delimiter stay in a thread-static
' StringBuilder and are searched on the next call. Because the buffer is per thread rather than
' per reader, calls on the same thread share that leftover text. readline uses the newline
' sequence as the delimiter.
Imports System.IO
Imports System.Text

''' new line decoder
Friend Class readeruntilLine
    ''' <summary>
    ''' ThreadStatic gives each thread its own buffer, created lazily on first use in readuntil.
    ''' </summary>
    <ThreadStatic()> Public Shared line As StringBuilder = Nothing
End Class

Namespace readerHelper
    Public Module readerHelper
        Public Function readuntil(ByVal reader As TextReader, ByVal until As String, Optional ByVal containsUntilChars As Boolean = False, Optional ByVal retrytimes As Int32 = 1024) As String
            Const bufflen As Int32 = 1024

            If reader Is Nothing Then
                Return Nothing
            End If

            If readeruntilLine.line Is Nothing Then
                readeruntilLine.line = New StringBuilder(bufflen)
            End If

            Dim readedchars As Int32 = 0
            ' Text left in the buffer by an earlier call has not been searched for this delimiter.
            Dim unsearched As Int32 = readeruntilLine.line.Length
            Dim buff(bufflen - 1) As Char
            Dim stoppos As Int32 = -1
            Dim i As Int64
            Dim untillen As Int64 = stringUtils.strlen(until)
            Dim rst As String

            Do
                'read until encounter errors
                Try
                    readedchars = reader.ReadBlock(buff, 0, bufflen)
                Catch e As Exception
                    ' A failed read and a read that returns no characters (such as at end of
                    ' stream) each use up one retry.
                    retrytimes -= 1
                    _errorHandle.raiseError("cannot read characters from reader, " + e.Message, errorHandle.errorType.system, ChrW(0), False, 0)
                End Try

                If readedchars > 0 Then
                    readeruntilLine.line.Append(buff, 0, readedchars)
                Else
                    retrytimes -= 1
                End If

                If stringUtils.isemptystring(readeruntilLine.line) = False Then
                    ' The search starts untillen - 1 characters before the newly added text, so a
                    ' delimiter split across two reads is found. E.g. with "\r\n", buffer "abc\r"
                    ' and a new read of "\n", the range is 3..3 and the match is found at 3.
                    For i = base.max(readeruntilLine.line.Length - readedchars - unsearched - untillen + 1, 0) To base.max(readeruntilLine.line.Length - untillen, -1)
                        If stringUtils.strcmp(readeruntilLine.line, i, untillen, until, 0, untillen, True) = 0 Then
                            stoppos = i
                            Exit For
                        End If
                    Next
                End If
                ' After the first pass the leftover text has been searched, so later passes only
                ' cover new reads and the straddling edge.
                unsearched = 0
            Loop While retrytimes <> 0 AndAlso stoppos = -1

            rst = Nothing
            ' When retries run out, the result is Nothing and all buffered text is kept for the
            ' next call.
            If retrytimes > 0 Then
                If containsUntilChars = True Then
                    rst = readeruntilLine.line.ToString(0, stoppos + untillen)
                Else
                    rst = readeruntilLine.line.ToString(0, stoppos)
                End If

                ' Drops the returned text and the delimiter, leaving any characters read past it
                ' for the next call.
                readeruntilLine.line.Remove(0, stoppos + untillen)
            End If

            Return rst
        End Function

        Public Function readline(ByVal reader As TextReader, Optional ByVal containsEOL As Boolean = False, Optional ByVal retrytimes As Int32 = 1024) As String
            Return readuntil(reader, newline.newline.incode(), containsEOL, retrytimes)
        End Function
    End Module
End Namespace
