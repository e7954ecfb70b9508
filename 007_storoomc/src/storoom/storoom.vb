' Wraps storclient calls (list, read, write, modify and seek) for a storage room server behind
' Boolean functions. initial must be called first to store the delegate that supplies host, port
' and retry count; every operation asserts that it is set. Each operation borrows a tcpTalk from
' the shared talkpool, asks the delegate where to connect, then runs the matching storclient try
' call with the client2room hold and live times. The talk is released on every path after it is
' taken. Failures are reported through raiseError and a False return.
Option Explicit On
Option Strict On

Option Compare Binary

Imports System.Net.Sockets

Imports nettalk
Imports common


Namespace storoom

    Public Module storoom

        ''' <summary>
        ''' The arguments are ByRef so the implementation can fill in host, port and retrytimes.
        ''' Returning False makes the caller drop the request.
        ''' </summary>
        Public Delegate Function getstoroomDelegate(ByRef host As String, ByRef port As Integer, ByRef retrytimes As Long) As Boolean
        ''' <summary> need to be set by the program that use this module </summary>
        Friend getstoroom As getstoroomDelegate = Nothing

        ''' <summary>
        ''' One pool is shared by all operations. A talk taken with getfree that is never released
        ''' stays busy, and once no talks are free, later getfree calls fail.
        ''' </summary>
        Friend talkpool As New pool(Of tcpTalk)()

        ''' <summary>
        ''' Only stores the delegate. Nothing checks it here; the assertion in each operation
        ''' catches a missing call.
        ''' </summary>
        Public Sub initial(ByRef getstoroomFunction As getstoroomDelegate)
            getstoroom = getstoroomFunction
        End Sub

        ''' <summary>
        ''' Fills l through storclient trylist. True is returned only when trylist reports success.
        ''' </summary>
        Public Function list(ByRef l As std.vector(Of String)) As Boolean

            _debug.assert(Not getstoroom Is Nothing, "should set getstoroom delegate before any storoom operations.")
            'get talk
            Dim talkid As Long, talk As tcpTalk = Nothing
            ' No talk has been taken yet on this path, so nothing needs releasing before
            ' returning.
            If Not talkpool.getfree(talkid, talk) Then
                raiseError("cannot get free tcpTalk instance from talkpool, ignore request.")
                Return False
            End If

            ' The values start as Nothing, which is 0 for the numeric ones, so the delegate is
            ' expected to fill all three.
            Dim host As String = Nothing, port As Integer = Nothing, retrytimes As Long = Nothing
            If Not getstoroom(host, port, retrytimes) Then
                raiseError("cannot get storoom host / port / retrytimes, ignore request.")
                ' The talk was already taken, so it goes back to the pool before the early return.
                talkpool.release(talkid)
                Return False
            End If

            ' CULng throws OverflowException if retrytimes is negative, so the talk would not be
            ' released. holdtime and livetime are both 1000 * 60 * 4 = 240000.
            If storclient.storclient.trylist(talk, host, port, l, CULng(retrytimes), talkTime.client2room.holdtime, talkTime.client2room.livetime) <> _returnValue.returnValue.success Then
                raiseError("cannot get list from storoom " & host & ":" & Convert.ToString(port) & ", ignore request.")
                talkpool.release(talkid)
                Return False
            End If

            ' The success path also returns the talk to the pool, so the function leaves the pool
            ' as it found it.
            talkpool.release(talkid)
            Return True

        End Function

        ''' <summary>
        ''' Fetches the content stored under key into buff, following the same pool, delegate and
        ''' release steps as list.
        ''' </summary>
        Public Function read(ByRef key As String, ByRef buff As bytes) As Boolean

            _debug.assert(Not getstoroom Is Nothing, "should set getstoroom delegate before any storoom operations.")
            'get talk
            Dim talkid As Long, talk As tcpTalk = Nothing
            If Not talkpool.getfree(talkid, talk) Then
                raiseError("cannot get free tcpTalk instance from talkpool, ignore request.")
                Return False
            End If

            Dim host As String = Nothing, port As Integer = Nothing, retrytimes As Long = Nothing
            If Not getstoroom(host, port, retrytimes) Then
                raiseError("cannot get storoom host / port / retrytimes, ignore request.")
                talkpool.release(talkid)
                Return False
            End If

            If storclient.storclient.tryread(talk, host, port, key, buff, CULng(retrytimes), talkTime.client2room.holdtime, talkTime.client2room.livetime) <> _returnValue.returnValue.success Then
                raiseError("cannot get content from storoom " & host & ":" & Convert.ToString(port) & ", key " & key & ", ignore request.")
                talkpool.release(talkid)
                Return False
            End If

            talkpool.release(talkid)
            Return True

        End Function

        ''' <summary>
        ''' Sends buff to be stored under key through trywrite.
        ''' </summary>
        Public Function write(ByRef key As String, ByRef buff As bytes) As Boolean

            _debug.assert(Not getstoroom Is Nothing, "should set getstoroom delegate before any storoom operations.")
            'get talk
            Dim talkid As Long, talk As tcpTalk = Nothing
            If Not talkpool.getfree(talkid, talk) Then
                raiseError("cannot get free tcpTalk instance from talkpool, ignore request.")
                Return False
            End If

            Dim host As String = Nothing, port As Integer = Nothing, retrytimes As Long = Nothing
            If Not getstoroom(host, port, retrytimes) Then
                raiseError("cannot get storoom host / port / retrytimes, ignore request.")
                talkpool.release(talkid)
                Return False
            End If

            If storclient.storclient.trywrite(talk, host, port, key, buff, CULng(retrytimes), talkTime.client2room.holdtime, talkTime.client2room.livetime) <> _returnValue.returnValue.success Then
                raiseError("cannot write content to storoom " & host & ":" & Convert.ToString(port) & ", key " & key & ", ignore request.")
                talkpool.release(talkid)
                Return False
            End If

            talkpool.release(talkid)
            Return True

        End Function

        ''' <summary>
        ''' Replaces the content under key with buff through trymodify. It follows the same steps as
        ''' write; only the storclient call differs.
        ''' </summary>
        Public Function modify(ByRef key As String, ByRef buff As bytes) As Boolean

            _debug.assert(Not getstoroom Is Nothing, "should set getstoroom delegate before any storoom operations.")
            'get talk
            Dim talkid As Long, talk As tcpTalk = Nothing
            If Not talkpool.getfree(talkid, talk) Then
                raiseError("cannot get free tcpTalk instance from talkpool, ignore request.")
                Return False
            End If

            Dim host As String = Nothing, port As Integer = Nothing, retrytimes As Long = Nothing
            If Not getstoroom(host, port, retrytimes) Then
                raiseError("cannot get storoom host / port / retrytimes, ignore request.")
                talkpool.release(talkid)
                Return False
            End If

            If storclient.storclient.trymodify(talk, host, port, key, buff, CULng(retrytimes), talkTime.client2room.holdtime, talkTime.client2room.livetime) <> _returnValue.returnValue.success Then
                raiseError("cannot modify content from storoom " & host & ":" & Convert.ToString(port) & ", key " & key & ", ignore request.")
                talkpool.release(talkid)
                Return False
            End If

            talkpool.release(talkid)
            Return True

        End Function

        ''' <summary>
        ''' Unlike the other operations, this one separates results: only failed is logged, success
        ''' returns True, and any other value returns False with no error.
        ''' </summary>
        Public Function seek(ByRef key As String) As Boolean

            _debug.assert(Not getstoroom Is Nothing, "should set getstoroom delegate before any storoom operations.")
            'get talk
            Dim talkid As Long, talk As tcpTalk = Nothing
            If Not talkpool.getfree(talkid, talk) Then
                raiseError("cannot get free tcpTalk instance from talkpool, ignore request.")
                Return False
            End If

            Dim host As String = Nothing, port As Integer = Nothing, retrytimes As Long = Nothing
            If Not getstoroom(host, port, retrytimes) Then
                raiseError("cannot get storoom host / port / retrytimes, ignore request.")
                talkpool.release(talkid)
                Return False
            End If

            ' The result is kept in a variable so the Select can tell failed apart from other
            ' values that are not success.
            Dim ret As _returnValue.returnValue = storclient.storclient.tryseek(talk, host, port, key, CULng(retrytimes), talkTime.client2room.holdtime, talkTime.client2room.livetime)
            Select Case ret

                Case _returnValue.returnValue.failed
                    raiseError("cannot seek key from storoom " & host & ":" & Convert.ToString(port) & ", key " & key & ", ignore request.")
                    talkpool.release(talkid)
                    Return False

                Case _returnValue.returnValue.success
                    talkpool.release(talkid)
                    Return True

                ' Any result other than failed or success still releases the talk and returns
                ' False, without calling raiseError.
                Case Else
                    talkpool.release(talkid)
                    Return False

            End Select

        End Function

    End Module

End Namespace
