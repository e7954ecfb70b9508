' Wraps the native browser control so it runs without dialogs and exposes its navigation-error
' event, and turns key presses into a marked text form and back. It also provides helpers that
' close any common reader, writer or stream, and that write a byte buffer with retries. A packed
' key string from packSpecialKey is meant to be read back by depackSpecialKey. isSpecialKeyChar
' gates packSpecialKeyChar, which asserts a one-character input.
Option Strict On
Option Explicit On
Imports System.Windows.Forms

''' <summary>
''' A WebBrowser that sets the native control to silent mode and re-raises the native NavigateError
''' event, which the managed WebBrowser does not expose.
''' </summary>
Public Class silentWebBrowser
    Inherits WebBrowser

    ''' <summary>
    ''' WithEvents typed reference to the native object, so the Handles clause below can subscribe
    ''' to its NavigateError event.
    ''' </summary>
    Private WithEvents webBrowser2 As SHDocVw.WebBrowser

    Public Event NavigateError(ByVal disp As Object, ByRef url As Object, ByRef frame As Object, ByRef statusCode As Object, ByRef cancel As Boolean)

    ''' <summary>
    ''' Silent is set on the native object before the base class attaches, so it is already in
    ''' effect for the base setup and later navigation.
    ''' </summary>
    Protected Overrides Sub AttachInterfaces(ByVal nativeActiveXObject As Object)
        webBrowser2 = CType(nativeActiveXObject, SHDocVw.WebBrowser)
        CType(webBrowser2, SHDocVw.IWebBrowser2).Silent = True
        MyBase.AttachInterfaces(nativeActiveXObject)
    End Sub

    ''' <summary>
    ''' Clearing the field also unhooks the WithEvents handler, so no native errors are forwarded
    ''' after detach.
    ''' </summary>
    Protected Overrides Sub DetachInterfaces()
        Me.webBrowser2 = Nothing
        MyBase.DetachInterfaces()
    End Sub

    Private Sub webBrowser2_NavigateError(ByVal pDisp As Object, ByRef URL As Object, ByRef Frame As Object, ByRef StatusCode As Object, ByRef Cancel As Boolean) Handles webBrowser2.NavigateError
        ' Arguments are ByRef in both events, so a subscriber that sets Cancel or changes URL
        ' passes that value back to the native event.
        RaiseEvent NavigateError(pDisp, URL, Frame, StatusCode, Cancel)
    End Sub

End Class

Public Class specialKeysHandle

    Public Class specialKeys
        ''' <summary>
        ''' Marker that must start a string for depackSpecialKey to treat it as a packed key; the
        ''' match starts at position 0.
        ''' </summary>
        Public Const prefix As String = "___@$#_SPECIALKEY_#$@___"
        Public Const control As String = "^CTRL^"
        Public Const alt As String = "^ALT^"
        Public Const shift As String = "^SHIFT^"
        ''' <summary>
        ''' Lengths are computed once and used as match lengths when scanning packed strings.
        ''' </summary>
        Public Shared ReadOnly prefixlen As Integer = CInt(stringUtils.strlen(specialKeys.prefix))
        Public Shared ReadOnly controllen As Integer = CInt(stringUtils.strlen(specialKeys.control))
        Public Shared ReadOnly altlen As Integer = CInt(stringUtils.strlen(specialKeys.alt))
        Public Shared ReadOnly shiftlen As Integer = CInt(stringUtils.strlen(specialKeys.shift))
    End Class

    Public Shared Function isTerminateKey(ByVal e As KeyEventArgs) As Boolean
        Return (e.Control AndAlso e.KeyCode = Keys.Q)
    End Function

    ''' <summary>
    ''' Only the Ctrl+Q terminate key counts as special, so isSpecialKey and isTerminateKey give the
    ''' same answer.
    ''' </summary>
    Public Shared Function isSpecialKey(ByVal e As KeyEventArgs) As Boolean
        Return isTerminateKey(e)
    End Function

    Public Shared Function packSpecialKey(ByVal e As KeyEventArgs) As String
        Dim res As String
        Dim iscontrol As Boolean = e.Control
        Dim isshift As Boolean = e.Shift
        Dim isalt As Boolean = e.Alt

        ' Modifiers are appended in the order control, alt, shift, then the key in brackets;
        ' depackSpecialKey accepts the modifier tokens in any order.
        res = specialKeys.prefix
        If iscontrol Then res &= specialKeys.control
        If isalt Then res &= specialKeys.alt
        If isshift Then res &= specialKeys.shift

        ' KeyCode is the key alone, not the typed character, so Ctrl+Q packs as prefix &
        ' "^CTRL^[Q]".
        res &= "[" & CStr(Convert.ToChar(CInt(e.KeyCode))) & "]"

        Return res
    End Function

    Public Shared Function packSpecialKeyChar(ByVal s As String) As String
        _debug.assert(stringUtils.strlen(s) = 1, "not a special key char, call isSpecialKeyChar first")
        ' A character with code 17 is mapped back to Ctrl+Q and packed as if that key had been
        ' pressed; any other character returns Nothing.
        If isTerminateKeyChar(s.Chars(0)) Then
            Return packSpecialKey(New KeyEventArgs(Keys.Q Or Keys.Control))
        End If
        Return Nothing
    End Function

    Public Shared Function isTerminateKeyChar(ByVal c As Char) As Boolean
        Return (Convert.ToInt32(c) = 17)
    End Function

    Public Shared Function isSpecialKeyChar(ByVal s As String) As Boolean
        If (stringUtils.strlen(s) <> 1) Then Return False
        Return isTerminateKeyChar(s.Chars(0))
    End Function

    Public Shared Function depackSpecialKey(ByVal input As String, ByRef e As KeyEventArgs) As Boolean
        ' this function check whether input contain a special key
        ' if so, it will convert it into event args and return true
        ' otherwise it will return false
        On Error Resume Next
        ' e is cleared first, so every False return leaves the caller with Nothing.
        e = Nothing
        stringUtils.kickNewlineChar(input)

        If stringUtils.strsame(input, 0, specialKeys.prefix, 0, specialKeys.prefixlen, True) Then
            Dim kvalue As Integer = 0
            Dim keyiscontrol As Boolean = False
            Dim keyisshift As Boolean = False
            Dim keyisalt As Boolean = False
            ' Scanning starts right after the prefix; each matched modifier token moves i to its
            ' last character, and the For step then moves past it.
            Dim i As Integer = CInt(stringUtils.strlen(specialKeys.prefix))
            For i = i To CInt(stringUtils.strlen(input) - 1)
                If stringUtils.strsame(input, i, specialKeys.control, 0, specialKeys.controllen, True) Then
                    keyiscontrol = True
                    i += CInt(stringUtils.strlen(specialKeys.control) - 1)
                ElseIf stringUtils.strsame(input, i, specialKeys.shift, 0, specialKeys.shiftlen, True) Then
                    keyisshift = True
                    i += CInt(stringUtils.strlen(specialKeys.shift) - 1)
                ElseIf stringUtils.strsame(input, i, specialKeys.alt, 0, specialKeys.altlen, True) Then
                    keyisalt = True
                    i += CInt(stringUtils.strlen(specialKeys.alt) - 1)
                ElseIf (stringUtils.strmid(input, i, 1) = "[") Then
                    ' Only a bracket holding exactly one character is read; for "[Q]" at i,
                    ' brightpos is i+2 and kvalue becomes 81, the code of Q, and i jumps to the
                    ' closing bracket.
                    Dim brightpos As Integer = input.IndexOf("]"c, i + 1)
                    If (brightpos <> -1) AndAlso (brightpos - i - 1 = 1) Then
                        kvalue = Convert.ToInt32(stringUtils.strmid(input, i + 1, brightpos - i - 1).Chars(0))
                        i = brightpos
                    End If
                Else
                    ' Any other character ends the parse with False, so unknown text after the
                    ' prefix rejects the whole input.
                    Return False
                End If
            Next
            ' The key code is ORed with modifier flags; "^CTRL^[Q]" after the prefix gives Keys.Q
            ' Or Keys.Control, the same value packSpecialKeyChar builds.
            e = New KeyEventArgs(CType(kvalue _
                                  Or ifoper(Of Integer)(keyiscontrol, Keys.Control, 0) _
                                  Or ifoper(Of Integer)(keyisshift, Keys.Shift, 0) _
                                  Or ifoper(Of Integer)(keyisalt, Keys.Alt, 0), Keys))
            Return True
        Else
            Return False
        End If
    End Function

End Class

Public Module streamhandle

    ''' <summary>
    ''' 64 attempts, used by writestream when no positive retry count is given or derived.
    ''' </summary>
    Public Const defaultRetryTimes As Long = 4 * 16

    ''' <summary>
    ''' Picks the close path by runtime type; text writers and streams are flushed before Close and
    ''' Dispose, while readers are only closed and disposed.
    ''' </summary>
    Public Function closestream(Of t)(ByVal oper As t) As Boolean
        On Error Resume Next
        Dim res As Boolean = True
        If oper Is Nothing Then
            res = False
        ElseIf TypeOf oper Is System.IO.TextWriter Then
            Dim textWriter As System.IO.TextWriter = CType(CObj(oper), System.IO.TextWriter)
            textWriter.Flush()
            textWriter.Close()
            textWriter.Dispose()
            res = True
        ElseIf TypeOf oper Is System.IO.TextReader Then
            Dim textReader As System.IO.TextReader = CType(CObj(oper), System.IO.TextReader)
            textReader.Close()
            textReader.Dispose()
            res = True
        ElseIf TypeOf oper Is System.IO.Stream Then
            Dim fstream As System.IO.Stream = CType(CObj(oper), System.IO.Stream)
            fstream.Flush()
            fstream.Close()
            fstream.Dispose()
            res = True
        ElseIf TypeOf oper Is System.IO.BinaryReader Then
            Dim stream As System.IO.BinaryReader = CType(CObj(oper), System.IO.BinaryReader)
            stream.Close()
        ElseIf TypeOf oper Is System.IO.BinaryWriter Then
            Dim stream As System.IO.BinaryWriter = CType(CObj(oper), System.IO.BinaryWriter)
            stream.Close()
        Else
            res = False
        End If
        ' not sure whether c++ style will work but just make a try
        Dim killer As t = Nothing
        oper = killer
        Return res
    End Function

    ''' <summary>
    ''' Writes length bytes from start, retrying on any exception; holdtime limits the total time in
    ''' milliseconds measured from starttime, and sleeptime is the pause between failed attempts.
    ''' </summary>
    Public Function writestream(ByVal s As System.IO.Stream, ByVal d As Byte(), Optional ByVal start As Integer = 0, Optional ByVal length As Integer = -1, Optional ByVal retrytimes As Integer = -1, Optional ByVal starttime As Long = -1, Optional ByVal holdtime As Long = -1, Optional ByVal sleeptime As Long = -1) As Boolean
        _debug.assert(s IsNot Nothing, "stream is nothing")
        _debug.assert(s.CanWrite, "stream cannot write")

        If starttime = -1 Then starttime = _time.ticksToMilliseconds(Now.Ticks)
        If length = -1 Then length = CInt(d.Length - start)
        If holdtime <> -1 Then
            ' With holdtime 1000 and sleeptime 50 and no retry count, the count becomes 1000 \ 50
            ' = 20.
            If retrytimes = -1 AndAlso sleeptime > 0 Then retrytimes = CInt(holdtime \ sleeptime)
            Try
                ' Not every stream supports a write timeout, so a failure to set it is ignored.
                s.WriteTimeout = CInt(holdtime)
            Catch : End Try
        End If
        If retrytimes <= 0 Then retrytimes = defaultRetryTimes
        Dim i As Integer
        For i = 0 To retrytimes - 1
            Try
                s.Write(d, start, length)
            Catch
                ' Without holdtime a failed write is retried at once; with it, the loop sleeps
                ' while time remains, and once holdtime has passed it forces i to the limit so the
                ' loop ends.
                If holdtime <> -1 Then
                    If (_time.ticksToMilliseconds(Now.Ticks) - starttime < holdtime) Then
                        If sleeptime <> -1 Then sleep(CInt(sleeptime))
                    Else
                        i = retrytimes
                    End If
                End If
                Continue For
            End Try
            Exit For
        Next

        ' Exit For leaves i below retrytimes only after a successful write; running out of
        ' attempts or time leaves i at or past the limit and returns False.
        Return i < retrytimes
    End Function

    Public Function writestream(ByVal s As System.IO.Stream, ByVal buff As bytes, Optional ByVal start As Integer = 0, Optional ByVal length As Integer = -1, Optional ByVal retrytimes As Integer = -1, Optional ByVal starttime As Long = -1, Optional ByVal holdtime As Long = -1, Optional ByVal sleeptime As Long = -1) As Boolean
        ' Unlike the array overload, a missing buffer or stream returns False instead of
        ' asserting.
        If (buff Is Nothing) OrElse (s Is Nothing) Then Return False
        Return writestream(s, buff.data, start, length, retrytimes, starttime, holdtime, sleeptime)
    End Function

End Module
