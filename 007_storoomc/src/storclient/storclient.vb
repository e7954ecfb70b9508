' Client-side calls to a storage server, each built on a tcpTalk. Every operation first resets the
' tcpTalk through initialTalk. It then puts a three-letter command code, plus any key or value,
' into sendData and sends it with talk(True). Field 0 of receiveData must be "suc" before any
' further fields are checked and parsed into ByRef outputs. Each operation has four forms: one on
' a caller-owned tcpTalk, one that makes its own, and two try forms that repeat the call until it
' succeeds or the attempt count runs out. The tcpTalk a caller passes in is the only state carried
' from one call to the next.
Imports storoomc.base
Imports storoomc.std

Namespace storclient

''' <summary>
''' Has no fields of its own, so separate calls share nothing except a tcpTalk that a caller chooses
''' to pass in again.
''' </summary>
Public Module storclient
#Region "public const"
''' <summary>
''' 240000, as for a client's talk to a room. initialTalk copies it unchanged into tcpTalk.holdtime.
''' </summary>
Public Const defaultHoldTime As Long = talkTime.client2room.holdtime
''' <summary>
''' 240000, as for a client's talk to a room. initialTalk copies it unchanged into tcpTalk.livetime.
''' </summary>
Public Const defaultLiveTime As Long = talkTime.client2room.livetime
#End Region

#Region "public static function"

#Region "talk"
''' <summary>
''' Prepares a tcpTalk for one request. A Nothing talk is replaced by a new instance, which the
''' caller receives back through ByRef. An existing talk keeps its object but has its sendData
''' emptied. Host, port and both timings are overwritten on every call, so one tcpTalk can be
''' pointed at a different server between operations. receiveData is not touched here; each
''' operation reads it only after its own talk(True).
''' </summary>
Public Sub initialTalk(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime)
    If talk Is Nothing Then
        talk = New tcpTalk
    Else
        ' Without this clear, every retry in a try wrapper would append another copy of the
        ' command and key to the request already built on the same talk.
        talk.sendData.clear()
    End If
    ' These four assignments run on both branches, so a reused talk always carries this call's
    ' host, port and timings rather than those of its previous use.
    talk.host = host
    talk.port = port
    talk.holdtime = holdtime
    talk.livetime = livetime
End Sub
#End Region

#Region "list"
''' <summary>
''' Asks the server for its key list. The reply must be "suc", then a count, then exactly that many
''' key fields; the keys are appended to l in reply order. l is created or cleared before the
''' request is sent, so it is empty after every failure that happens before the copy loop. Returns
''' success only when every field check passes.
''' </summary>
Public Function list(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByRef l As std.vector(Of String), Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    ' l is reset before talking, so a caller never sees keys from an earlier call mixed with this
    ' call's keys, even when the same vector is reused across retries.
    If l Is Nothing Then
        l = New vector(Of String)
    Else
        l.clear()
    End If
    ' The request is the single field "lst"; no key or other argument follows it.
    assert(talk.sendData.insert("lst"), "talk.sendData.insert(list) returns false.")
    ' talk(True) sends what sendData holds and fills receiveData; a false result goes to the final
    ' Else branch, which reports the host and port.
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            ' A reply without even a status field is reported as a program error and returns
            ' false.
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            ' Field 0 is the status; any value other than "suc" falls through to the fail-status
            ' branch further down.
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                If talk.receiveData.fieldCount = 1 Then
                    ' A success reply with only the status field lacks the count that the rest of
                    ' the parse depends on, so it is rejected.
                    raiseError("talk.receiveData.fieldCount=1, contains no count info.", errorHandle.errorType.program, ChrW(0), False, 0)
                    Return returnValue.[false]
                Else
                    Dim str As String = Nothing
                    str = talk.receiveData.take(Of String)(1)
                    Dim count As UInt64 = Nothing
                    ' Field 1 must convert to an unsigned 64-bit count; a field that does not
                    ' convert is reported as a system error and no key is copied.
                    If convertor.touint64(str, count, 10) Then
                        ' The reply must hold exactly the status, the count and count keys.
                        ' Example: count 3 needs fieldCount 5; a reply of 4 or 6 fields is
                        ' rejected before any key is copied, so l stays empty.
                        If talk.receiveData.fieldCount <> (count + 2) Then
                            raiseError("talk.receiveData.fieldCount<>count+2.", errorHandle.errorType.program, ChrW(0), False, 0)
                            Return returnValue.[false]
                        Else
                            ' Keys sit at fields 2 through count+1. With count 3 the loop reads
                            ' fields 2, 3 and 4. With count 0 the range 2 To 1 is empty, so the
                            ' call succeeds with an empty l.
                            For index As ULong = 2 To count + 1
                                assert(l.push_back(talk.receiveData.take(Of String)(index)), "l.push_back returns false.")
                            Next
                            Return returnValue.success
                        End If
                    Else
                        raiseError("storserver returns no uint64 for keycount.", errorHandle.errorType.system, ChrW(0), False, 0)
                        Return returnValue.[false]
                    End If
                End If
            Else
                ' The server answered, but not with "suc"; the message carries host and port so
                ' the failing server can be identified.
                raiseError("storserver returns fail status when list, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        ' This branch returns Nothing instead of returnValue.false; the try wrappers below exit
        ' only on a result that tests true, so they try again after it.
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form that starts with no tcpTalk. The one that list creates stays local and is not
''' handed back to the caller.
''' </summary>
Public Function list(ByVal host As String, ByVal port As Integer, ByRef l As vector(Of String), Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return list(talk, host, port, l, holdtime, livetime)
End Function

''' <summary>
''' Calls list up to retrytimes times and stops at the first success. retrytimes counts attempts,
''' not extra tries: 3 allows at most three calls, and 0 makes no call and returns the initial
''' False. The same talk is reused across attempts, and l reflects only the last attempt because
''' list resets it each time.
''' </summary>
Public Function trylist(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByRef l As vector(Of String), ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    ' retrytimes is ByVal, so counting it down here leaves the caller's variable unchanged.
    While retrytimes > 0
        ret = list(talk, host, port, l, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same loop without a caller talk. talk starts as Nothing, the first list call creates it through
''' ByRef, and later attempts reuse that instance with a cleared sendData.
''' </summary>
Public Function trylist(ByVal host As String, ByVal port As Integer, ByRef l As vector(Of String), ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = list(talk, host, port, l, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "status"
''' <summary>
''' Asks the server for two slice counts. A success reply must have exactly three fields: the
''' status, the all-slices count and the unhealthy-slices count. The two counts are converted into
''' their ByRef outputs in that order. A reply of three fields passes the shape check; a reply of
''' two or four fields is rejected before anything is converted.
''' </summary>
Public Function status(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByRef allSlicesCount As ULong, ByRef unhealthSlicesCount As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    ' The request is the single field "sts", with no key.
    assert(talk.sendData.insert("sts"), "talk.sendData.insert(status) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                ' Exactly three fields are required on success. A shorter or longer reply is a
                ' program error, and neither output is written because no conversion has run yet.
                If talk.receiveData.fieldCount <> 3 Then
                    raiseError("talk.receiveData.fieldCount<>3 when status command returns success.", errorHandle.errorType.program, ChrW(0), False, 0)
                    Return returnValue.[false]
                Else
                    Dim str As String = Nothing
                    str = talk.receiveData.take(Of String)(1)
                    ' allSlicesCount is converted first. If that succeeds and field 2 then fails,
                    ' the call returns false with allSlicesCount already holding the new value.
                    If convertor.touint64(str, allSlicesCount, 10) Then
                        str = talk.receiveData.take(Of String)(2)
                        If convertor.touint64(str, unhealthSlicesCount, 10) Then
                            Return returnValue.success
                        Else
                            raiseError("storserver returns no uint64 for unhealth_slices_count.", errorHandle.errorType.system, ChrW(0), False, 0)
                            Return returnValue.[false]
                        End If
                    Else
                        raiseError("storserver returns no uint64 for all_slices_count.", errorHandle.errorType.system, ChrW(0), False, 0)
                        Return returnValue.[false]
                    End If
                End If
            Else
                ' A non-"suc" status is reported with host and port and returns false, without
                ' looking at the count fields.
                raiseError("storserver returns fail status when check status, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        ' As in list, a failed talk returns Nothing rather than returnValue.false.
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk that is not returned; both counts come back through ByRef
''' exactly as in the talk overload.
''' </summary>
Public Function status(ByVal host As String, ByVal port As Integer, ByRef allSlicesCount As ULong, ByRef unhealthSlicesCount As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return status(talk, host, port, allSlicesCount, unhealthSlicesCount, holdtime, livetime)
End Function

''' <summary>
''' Calls status up to retrytimes times on the caller's talk and stops at the first success. Both
''' counts hold whatever the last attempt wrote, which may come from a failed attempt. A retrytimes
''' of 0 makes no call at all.
''' </summary>
Public Function trystatus(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByRef allSlicesCount As ULong, ByRef unhealthSlicesCount As ULong, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = status(talk, host, port, allSlicesCount, unhealthSlicesCount, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk that starts as Nothing, is created by the first status call, and
''' is reused by every later attempt.
''' </summary>
Public Function trystatus(ByVal host As String, ByVal port As Integer, ByRef allSlicesCount As ULong, ByRef unhealthSlicesCount As ULong, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = status(talk, host, port, allSlicesCount, unhealthSlicesCount, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "capacity"
''' <summary>
''' Asks for the server's capacity. The request is "cap", and a success reply must have exactly two
''' fields: the status, then the value converted into cap. cap is not written when the field count
''' is wrong, so after a malformed reply it keeps the caller's earlier value.
''' </summary>
Public Function capacity(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByRef cap As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("cap"), "talk.sendData.insert(capacity) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                ' One number is expected after the status; zero or several numbers make the reply
                ' a program error.
                If talk.receiveData.fieldCount <> 2 Then
                    raiseError("talk.receiveData.fieldCount<>2 when capacity command returns success.", errorHandle.errorType.program, ChrW(0), False, 0)
                    Return returnValue.[false]
                Else
                    Dim str As String = Nothing
                    str = talk.receiveData.take(Of String)(1)
                    ' The conversion writes cap directly; failure here is treated as a system
                    ' error because the server sent a field that is not an unsigned 64-bit number.
                    If convertor.touint64(str, cap, 10) Then
                        Return returnValue.success
                    Else
                        raiseError("storserver returns no uint64 for capacity.", errorHandle.errorType.system, ChrW(0), False, 0)
                        Return returnValue.[false]
                    End If
                End If
            Else
                raiseError("storserver returns fail status when check capacity, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function capacity(ByVal host As String, ByVal port As Integer, ByRef cap As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return capacity(talk, host, port, cap, holdtime, livetime)
End Function

''' <summary>
''' Calls capacity up to retrytimes times on the caller's talk, stopping at the first success; cap
''' holds the last attempt's value.
''' </summary>
Public Function trycapacity(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByRef cap As ULong, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = capacity(talk, host, port, cap, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk. Here retrytimes is a signed Long rather than ULong, so a zero
''' or negative count makes no call and returns the initial False.
''' </summary>
Public Function trycapacity(ByVal host As String, ByVal port As Integer, ByRef cap As ULong, ByVal retrytimes As Long, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = capacity(talk, host, port, cap, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "value size"
''' <summary>
''' Same request and reply shape as capacity, but with the command "vsz". A success reply must be
''' exactly the status and one number, which is converted into size.
''' </summary>
Public Function valuesize(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByRef size As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    ' The single request field is "vsz"; no key is sent, so the size asked for is not tied to a
    ' particular key, unlike sizeof below.
    assert(talk.sendData.insert("vsz"), "talk.sendData.insert(size) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                ' Any field count other than two on success is a program error, and size is left
                ' unwritten.
                If talk.receiveData.fieldCount <> 2 Then
                    raiseError("talk.receiveData.fieldCount<>2 when size command returns success.", errorHandle.errorType.program, ChrW(0), False, 0)
                    Return returnValue.[false]
                Else
                    Dim str As String = Nothing
                    str = talk.receiveData.take(Of String)(1)
                    If convertor.touint64(str, size, 10) Then
                        Return returnValue.success
                    Else
                        raiseError("storserver returns no uint64 for size.", errorHandle.errorType.system, ChrW(0), False, 0)
                        Return returnValue.[false]
                    End If
                End If
            Else
                raiseError("storserver returns fail status when check size, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function valuesize(ByVal host As String, ByVal port As Integer, ByRef size As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return valuesize(talk, host, port, size, holdtime, livetime)
End Function

''' <summary>
''' Calls valuesize up to retrytimes times on the caller's talk; size reflects the last attempt.
''' </summary>
Public Function tryvaluesize(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByRef size As ULong, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = valuesize(talk, host, port, size, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk created by the first attempt and reused afterwards.
''' </summary>
Public Function tryvaluesize(ByVal host As String, ByVal port As Integer, ByRef size As ULong, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = valuesize(talk, host, port, size, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "seek"
''' <summary>
''' Sends "sek" followed by the key and reports only the status field. A non-"suc" status returns
''' false without calling raiseError, unlike list, status, capacity, valuesize, read and sizeof. A
''' negative answer therefore leaves no error report, while a failed talk still raises one.
''' </summary>
Public Function seek(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("sek"), "talk.sendData.insert(seek) returns false.")
    ' The key follows the command as the second field of the request; both inserts are asserted
    ' rather than checked.
    assert(talk.sendData.insert(key), "talk.sendData.insert(key) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            ' Only field 0 is read; any further fields in the reply are ignored and never cause a
            ' failure.
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                Return returnValue.success
            Else
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function seek(ByVal host As String, ByVal port As Integer, ByVal key As String, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return seek(talk, host, port, key, holdtime, livetime)
End Function

''' <summary>
''' Calls seek up to retrytimes times and stops at the first "suc". Because seek returns false for
''' an ordinary negative status too, each negative answer also uses up an attempt.
''' </summary>
Public Function tryseek(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = seek(talk, host, port, key, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk that the first seek call creates.
''' </summary>
Public Function tryseek(ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = seek(talk, host, port, key, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "read"
''' <summary>
''' Sends "rad" and the key. A success reply must have exactly two fields; the second is copied into
''' buff by receiveData.take(1, buff). buff is ByRef, so take may hand back a different bytes
''' object. buff is left as passed on every path that fails before that call.
''' </summary>
Public Function read(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, ByRef buff As bytes, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("rad"), "talk.sendData.insert(read) returns false.")
    assert(talk.sendData.insert(key), "talk.sendData.insert(key) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                ' A success reply that lacks the value field, or has more than one, is a program
                ' error.
                If talk.receiveData.fieldCount <> 2 Then
                    raiseError("talk.receiveData.fieldCount<>2 when read command returns success.", errorHandle.errorType.program, ChrW(0), False, 0)
                    Return returnValue.[false]
                Else
                    ' take(1, buff) is the step that fills buff; if it reports false the call is a
                    ' system error even though the status was "suc".
                    If talk.receiveData.take(1, buff) Then
                        Return returnValue.success
                    Else
                        raiseError("talk.receiveData.take(1,buff) returns false.", errorHandle.errorType.system, ChrW(0), False, 0)
                        Return returnValue.[false]
                    End If
                End If
            Else
                raiseError("storserver returns fail status when read, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk; buff comes back through ByRef as in the talk overload.
''' </summary>
Public Function read(ByVal host As String, ByVal port As Integer, ByVal key As String, ByRef buff As bytes, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return read(talk, host, port, key, buff, holdtime, livetime)
End Function

''' <summary>
''' Calls read up to retrytimes times on the caller's talk; buff holds whatever the last attempt
''' left in it.
''' </summary>
Public Function tryread(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, ByRef buff As bytes, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = read(talk, host, port, key, buff, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Here retrytimes is an Integer placed before key, while the talk overload takes a ULong after
''' buff. Positional callers of the two forms must therefore order their arguments differently.
''' </summary>
Public Function tryread(ByVal host As String, ByVal port As Integer, ByVal retrytimes As Integer, ByVal key As String, ByRef buff As bytes, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = read(talk, host, port, key, buff, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "modify"
''' <summary>
''' Sends "mod", the key and buff as three request fields, and reports only the status. The
''' insertion of buff is checked rather than asserted. If it fails, nothing is sent and an error
''' naming buff is raised, while sendData still holds the command and key until the next initialTalk
''' clears it.
''' </summary>
Public Function modify(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal buff As bytes, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("mod"), "talk.sendData.insert(modify) returns false.")
    assert(talk.sendData.insert(key), "talk.sendData.insert(key) returns false.")
    ' The command and key are already in sendData at this point; only a successful insert of buff
    ' lets the request go out.
    If talk.sendData.insert(buff) Then
        If talk.talk(True) Then
            If talk.receiveData.fieldCount = 0 Then
                raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
                Return returnValue.[false]
            Else
                ' A "suc" status is success; any other status returns false with no error raised,
                ' and fields after the status are ignored.
                If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                    Return returnValue.success
                Else
                    Return returnValue.[false]
                End If
            End If
        Else
            raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
            Return Nothing
        End If
    Else
        raiseError("talk.sendData.insert(buff) returns false, invalid buff parameter.", errorHandle.errorType.system, ChrW(0), False, 0)
        Return returnValue.[false]
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function modify(ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal buff As bytes, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return modify(talk, host, port, key, buff, holdtime, livetime)
End Function

''' <summary>
''' Calls modify up to retrytimes times; each attempt rebuilds the request from the same key and
''' buff after initialTalk clears sendData.
''' </summary>
Public Function trymodify(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal buff As bytes, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = modify(talk, host, port, key, buff, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk that starts as Nothing and is created by the first modify call.
''' </summary>
Public Function trymodify(ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal buff As bytes, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = modify(talk, host, port, key, buff, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "delete"
''' <summary>
''' Sends "del" and the key. Success depends only on field 0 being "suc"; any other status returns
''' false with no error report.
''' </summary>
Public Function delete(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("del"), "talk.sendData.insert(delete) returns false.")
    ' The key is the only argument; no value field follows it.
    assert(talk.sendData.insert(key), "talk.sendData.insert(key) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                Return returnValue.success
            Else
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function delete(ByVal host As String, ByVal port As Integer, ByVal key As String, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return delete(talk, host, port, key, holdtime, livetime)
End Function

''' <summary>
''' Calls delete up to retrytimes times and stops at the first "suc"; a negative status also counts
''' as a failed attempt and is sent again.
''' </summary>
Public Function trydelete(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = delete(talk, host, port, key, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk reused across attempts.
''' </summary>
Public Function trydelete(ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = delete(talk, host, port, key, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "write"
''' <summary>
''' Same request shape as modify, but with the command "wrt": command, key, then buff. It uses the
''' same checked insertion of buff and reads only the status from the reply.
''' </summary>
Public Function write(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal buff As bytes, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("wrt"), "talk.sendData.insert(write) returns false.")
    assert(talk.sendData.insert(key), "talk.sendData.insert(key) returns false.")
    ' If buff cannot be inserted, the request is never sent and the caller gets returnValue.false
    ' with a system error.
    If talk.sendData.insert(buff) Then
        If talk.talk(True) Then
            If talk.receiveData.fieldCount = 0 Then
                raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
                Return returnValue.[false]
            Else
                If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                    Return returnValue.success
                Else
                    Return returnValue.[false]
                End If
            End If
        Else
            raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
            Return Nothing
        End If
    Else
        raiseError("talk.sendData.insert(buff) returns false, invalid buff parameter.", errorHandle.errorType.system, ChrW(0), False, 0)
        Return returnValue.[false]
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function write(ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal buff As bytes, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return write(talk, host, port, key, buff, holdtime, livetime)
End Function

''' <summary>
''' Calls write up to retrytimes times on the caller's talk, resending the same key and buff each
''' time.
''' </summary>
Public Function trywrite(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal buff As bytes, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = write(talk, host, port, key, buff, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk created by the first write call.
''' </summary>
Public Function trywrite(ByVal host As String, ByVal port As Integer, ByVal key As String, ByVal buff As bytes, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = write(talk, host, port, key, buff, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "open"
''' <summary>
''' Sends the single field "opn" and reports only the status. close, full, health, retire and empty
''' below follow the same status-only pattern and differ only in their command code.
''' </summary>
Public Function open(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("opn"), "talk.sendData.insert(open) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            ' Only field 0 decides the result; a non-"suc" status returns false without
            ' raiseError.
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                Return returnValue.success
            Else
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function open(ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return open(talk, host, port, holdtime, livetime)
End Function

''' <summary>
''' Calls open up to retrytimes times on the caller's talk and stops at the first "suc".
''' </summary>
Public Function tryopen(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = open(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk that starts as Nothing.
''' </summary>
Public Function tryopen(ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = open(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "close"
''' <summary>
''' Status-only request with the command "cls"; a non-"suc" status returns false with no error, and
''' a failed talk returns Nothing after raising one.
''' </summary>
Public Function close(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("cls"), "talk.sendData.insert(close) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                Return returnValue.success
            Else
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function close(ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return close(talk, host, port, holdtime, livetime)
End Function

''' <summary>
''' Calls close up to retrytimes times on the caller's talk, stopping at the first success.
''' </summary>
Public Function tryclose(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = close(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk created by the first attempt.
''' </summary>
Public Function tryclose(ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = close(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "full"
''' <summary>
''' Status-only request with the command "ful". A "suc" status gives success; any other status gives
''' false with no error raised, so the caller decides what a false answer means.
''' </summary>
Public Function full(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("ful"), "talk.sendData.insert(full) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                Return returnValue.success
            Else
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function full(ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return full(talk, host, port, holdtime, livetime)
End Function

''' <summary>
''' Calls full up to retrytimes times. A plain false answer is retried like a failed talk, so a
''' caller polling for "suc" can use the count as a bound.
''' </summary>
Public Function tryfull(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = full(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk.
''' </summary>
Public Function tryfull(ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = full(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "health"
''' <summary>
''' Status-only request with the command "hlt"; only field 0 being "suc" counts as success.
''' </summary>
Public Function health(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("hlt"), "talk.sendData.insert(health) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                Return returnValue.success
            Else
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function health(ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return health(talk, host, port, holdtime, livetime)
End Function

''' <summary>
''' Calls health up to retrytimes times on the caller's talk; a retrytimes of 0 makes no call and
''' returns False.
''' </summary>
Public Function tryhealth(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = health(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk.
''' </summary>
Public Function tryhealth(ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = health(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "retire"
''' <summary>
''' Status-only request with the command "rtr"; a non-"suc" status returns false silently, and a
''' failed talk raises an error naming host and port.
''' </summary>
Public Function retire(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("rtr"), "talk.sendData.insert(retire) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                Return returnValue.success
            Else
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function retire(ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return retire(talk, host, port, holdtime, livetime)
End Function

''' <summary>
''' Calls retire up to retrytimes times on the caller's talk, stopping at the first success.
''' </summary>
Public Function tryretire(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = retire(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk.
''' </summary>
Public Function tryretire(ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = retire(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "empty"
''' <summary>
''' Status-only request with the command "emp"; the reply's fields after the status are ignored.
''' </summary>
Public Function empty(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("emp"), "talk.sendData.insert(empty) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                Return returnValue.success
            Else
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function empty(ByVal host As String, ByVal port As Integer, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return empty(talk, host, port, holdtime, livetime)
End Function

''' <summary>
''' Calls empty up to retrytimes times on the caller's talk, stopping at the first success.
''' </summary>
Public Function tryempty(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = empty(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Same retry loop on a local talk.
''' </summary>
Public Function tryempty(ByVal host As String, ByVal port As Integer, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = empty(talk, host, port, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#Region "sizeof"
''' <summary>
''' Sends "szf" and the key, and expects exactly two fields on success, converting field 1 into
''' size. The conversion error message includes the key; it is the only message in this module that
''' names one.
''' </summary>
Public Function sizeof(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, ByRef size As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    initialTalk(talk, host, port, holdtime, livetime)
    assert(talk.sendData.insert("szf"), "talk.sendData.insert(sizeof) returns false.")
    assert(talk.sendData.insert(key), "talk.sendData.insert(key) returns false.")
    If talk.talk(True) Then
        If talk.receiveData.fieldCount = 0 Then
            raiseError("talk.receiveData.fieldCount=0, contains no response.", errorHandle.errorType.program, ChrW(0), False, 0)
            Return returnValue.[false]
        Else
            If strsame(talk.receiveData.take(Of String)(0), "suc", False) Then
                ' Any field count other than two on success is a program error, and size is left
                ' unwritten.
                If talk.receiveData.fieldCount <> 2 Then
                    raiseError("talk.receiveData.fieldCount<>2 when sizeof command returns success.", errorHandle.errorType.program, ChrW(0), False, 0)
                    Return returnValue.[false]
                Else
                    Dim str As String = Nothing
                    str = talk.receiveData.take(Of String)(1)
                    If convertor.touint64(str, size, 10) Then
                        Return returnValue.success
                    Else
                        raiseError("storserver returns no uint64 for sizeof " & key, errorHandle.errorType.system, ChrW(0), False, 0)
                        Return returnValue.[false]
                    End If
                End If
            Else
                raiseError("storserver returns fail status when sizeof, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
                Return returnValue.[false]
            End If
        End If
    Else
        raiseError("cannot talk with storserver, host " & talk.host & ", port " & Convert.ToString(talk.port), errorHandle.errorType.system, ChrW(0), False, 0)
        Return Nothing
    End If
End Function

''' <summary>
''' Convenience form on a fresh tcpTalk, not returned to the caller.
''' </summary>
Public Function sizeof(ByVal host As String, ByVal port As Integer, ByVal key As String, ByRef size As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Return sizeof(talk, host, port, key, size, holdtime, livetime)
End Function

''' <summary>
''' Calls sizeof up to retrytimes times on the caller's talk; size holds the last attempt's value.
''' </summary>
Public Function trysizeof(ByRef talk As tcpTalk, ByVal host As String, ByVal port As Integer, ByVal key As String, ByRef size As ULong, ByVal retrytimes As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = sizeof(talk, host, port, key, size, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function

''' <summary>
''' Retries sizeof on a local talk. It is named tryesizeof and takes retrytimes as an Integer before
''' key, so it is not an overload of trysizeof and must be called by this name and in this argument
''' order.
''' </summary>
Public Function tryesizeof(ByVal host As String, ByVal port As Integer, ByVal retrytimes As Integer, ByVal key As String, ByRef size As ULong, Optional ByVal holdtime As Long = defaultHoldTime, Optional ByVal livetime As Long = defaultLiveTime) As returnValue
    Dim talk As tcpTalk = Nothing
    Dim ret As returnValue = False
    While retrytimes > 0
        ret = sizeof(talk, host, port, key, size, holdtime, livetime)
        If ret Then
            Exit While
        End If
        retrytimes -= 1
    End While
    Return ret
End Function
#End Region

#End Region

End Module
End Namespace
