' Wraps BinaryReader reads so that failure is reported as a False return instead of an exception,
' with the value passed out through the ByRef argument. When needmsg is True, the exception
' message is also passed to raiseError as a system error. Each function follows the same try,
' assign, return pattern.
Option Explicit On
Option Strict On

Namespace binaryReaderHelper
Public Module binaryReaderHelper
    Public Function readUInt64(ByVal reader As System.IO.BinaryReader, ByRef rtn As ULong, Optional ByVal needmsg As Boolean = False) As Boolean
        Try
            ' The assignment happens only after the read succeeds, so on failure rtn keeps
            ' whatever the caller had in it; the same holds for the other two readers.
            rtn = reader.ReadUInt64()
            Return True
        Catch e As Exception
            If needmsg = True Then
                raiseError("cannot read uint64 from BinaryReader, " & e.Message, errorHandle.errorType.system, Nothing, False, 0)
            End If
            Return False
        End Try
    End Function

    Public Function readString(ByVal reader As System.IO.BinaryReader, ByRef s As String, Optional ByVal needmsg As Boolean = False) As Boolean
        Try
            s = reader.ReadString()
            Return True
        Catch e As Exception
            If needmsg = True Then
                raiseError("cannot read string from BinaryReader, " & e.Message, errorHandle.errorType.system, Nothing, False, 0)
            End If
            Return False
        End Try
    End Function

    Public Function readInt64(ByVal reader As System.IO.BinaryReader, ByRef rtn As Long, Optional ByVal needmsg As Boolean = False) As Boolean
        Try
            rtn = reader.ReadInt64()
            Return True
        Catch e As Exception
            If needmsg = True Then
                raiseError("cannot read int64 from BinaryReader, " & e.Message, errorHandle.errorType.system, Nothing, False, 0)
            End If
            Return False
        End Try
    End Function
End Module
End Namespace
