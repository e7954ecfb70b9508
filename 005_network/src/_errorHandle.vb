' Builds, parses and emits timestamped log lines. patchupErrMsg writes a line as the lowercase
' type character, a separator, the time, a separator, then the text plus any extra info, and
' breakupErrMsg splits such a line back apart. The short raiseError forwards to the overload that
' takes a display mode, passing the shared mode field. That overload shows the line on the console
' or in a message box unless its type is skipped, then appends it to the shared fileStream.
' initial(fileName) opens that stream, initial(mode) sets the mode, and finalize closes the
' stream; finalize also runs on unhandled exceptions outside debug mode.
Imports errorHandle.errorHandle

Public Module _errorHandle
    Public Function defaultLogFilename() As String
        ' The time uses "-" between its parts, where the ReadOnly field in the errorHandle module
        ' uses ":". Inside this module the unqualified name resolves to this function, so
        ' raiseError gets a fresh time on each call.
        Return ".\log\" + applicationSign() + "_" + shortTime("_", "-", "-")
    End Function

    Public Sub raiseError(ByVal errMsg As String,
                Optional ByVal errType As errorHandle.errorType = errorHandle.errorType.information,
                Optional ByVal errTypeChar As Char = Nothing,
                Optional ByVal autologfile As Boolean = False,
                Optional ByVal additionaljump As Integer = 0)
        ' Adds one to additionaljump for this extra wrapping layer before the count reaches
        ' callingcode in the other overload.
        raiseError(mode, errMsg, errType, errTypeChar, autologfile, additionaljump + 1)
    End Sub

    Public Function patchupErrMsg(ByVal errmsg As String,
            Optional ByVal errType As errorHandle.errorType = errorHandle.errorType.information,
            Optional ByVal errTypeChar As Char = Nothing,
            Optional ByVal extraInfo As String = Nothing) As String
        ' Only values 1 to 8 are valid, because indexes 0 and 9 of errorTypeChar are "_" padding;
        ' for example critical (2) maps to 'c'.
        assert(errType > 0 AndAlso errType < 9, "errType should not be first and last.")
        Dim msg As String = Nothing
        ' For the other type, the caller's own character replaces the table's 'o', so callers can
        ' tag lines with letters of their own.
        If errType = errorHandle.errorType.other Then
            msg = Char.ToLower(errTypeChar)
        Else
            msg = Char.ToLower(errorTypeChar(errType))
        End If
        msg = msg + seperator
        msg = msg + shortTime(" ", "-", ":")
        msg = msg + seperator
        ' raiseError passes extraInfo as separator + "@" + the calling location, so that text
        ' follows the message directly. For example "disk full" of type critical becomes "c,
        ' <time>, disk full, @<location>".
        errmsg = msg + errmsg + extraInfo
        strrplc(errmsg, newline.incode(), vbLf)
        Return errmsg
    End Function

    ''' <summary>
    ''' Reverses patchupErrMsg by splitting only at the first two separators, so any separators in
    ''' the message text, including the appended ", @..." part, stay in msg. It returns False when
    ''' either separator is missing, and the ByRef outputs may already be partly set at that point.
    ''' </summary>
    Public Function breakupErrMsg(ByVal errmsg As String,
            ByRef errType As errorHandle.errorType,
            ByRef errTypeChar As Char,
            ByRef time As String,
            ByRef msg As String) As Boolean
        Dim len As Long = strlen(seperator)
        Dim pos As Integer = errmsg.IndexOf(seperator)
        If pos <> -1 Then
            ' Assigning the prefix to a Char keeps only its first character.
            errTypeChar = strleft(errmsg, pos)
            errmsg = strmid(errmsg, pos + len, -1)
            Dim iter As Integer = 1
            ' Searches indexes 1 to 8 of errorTypeChar. A caller-chosen character such as 'x'
            ' matches none, so iter ends at 9 and the type becomes other; 'o' itself matches at 8,
            ' which is also other.
            While iter <= 8
                If errorTypeChar(iter) = errTypeChar Then
                    errType = iter
                    Exit While
                End If
                iter += 1
            End While
            If iter = 9 Then
                errType = errorHandle.errorType.other
            End If
        Else
            Return False
        End If

        ' Time values from patchupErrMsg contain spaces but no ", ", so the second separator marks
        ' the end of the time.
        pos = errmsg.IndexOf(seperator)
        If pos <> -1 Then
            time = strleft(errmsg, pos)
            errmsg = strmid(errmsg, pos + len, -1)
        Else
            Return False
        End If

        msg = errmsg
        Return True
    End Function

    Public Sub raiseError(ByVal mode As errorHandle.displayMode,
            ByVal errmsg As String,
            Optional ByVal errtype As errorHandle.errorType = errorHandle.errorType.information,
            Optional ByVal errtypeChar As Char = Nothing,
            Optional ByVal autologfile As Boolean = False,
            Optional ByVal additionaljump As Integer = 0)
        ' The caller location goes in as extra info, so it becomes part of the line that is both
        ' displayed and written to the file.
        errmsg = patchupErrMsg(errmsg, errtype, errtypeChar, seperator + "@" + callingcode(additionaljump + 1))
        Dim color As ConsoleColor
        Dim ret As Byte()
        ' Holding this lock around the colour change, the write, the colour restore and the file
        ' append stops lines from different threads from interleaving or taking on each other's
        ' colours.
        SyncLock Console.Error
            ' skipErrorType hides matching types from the display only; they are still written to
            ' the log file below. For the other type the table's 'o' is checked, not the caller's
            ' character.
            If errorHandle.errorHandle.skipErrorType.IndexOf(errorTypeChar(errtype).ToString()) = -1 Then
                If mode = errorHandle.displayMode.console Then
                    color = Nothing
                    If colorful Then
                        ' The current colour is saved so it can be put back after the line is
                        ' written.
                        color = Console.ForegroundColor()
                        If errtype = errorHandle.errorType.application Then
                            Console.ForegroundColor = ConsoleColor.Blue
                        ElseIf errtype = errorHandle.errorType.critical Then
                            Console.ForegroundColor = ConsoleColor.Red
                        ElseIf errtype = errorHandle.errorType.exclamation Then
                            Console.ForegroundColor = ConsoleColor.Yellow
                        ElseIf errtype = errorHandle.errorType.information Then
                            Console.ForegroundColor = ConsoleColor.White
                        ElseIf errtype = errorHandle.errorType.other Then
                            Console.ForegroundColor = ConsoleColor.Magenta
                        ElseIf errtype = errorHandle.errorType.user Then
                            Console.ForegroundColor = ConsoleColor.Cyan
                        ElseIf errtype = errorHandle.errorType.system Then
                            Console.ForegroundColor = ConsoleColor.Gray
                        Else
                            ' Warning is the only value from 1 to 8 without its own branch, so it
                            ' is shown in green.
                            Console.ForegroundColor = ConsoleColor.Green
                        End If
                    End If
                    Console.Error.WriteLine(errmsg)
                    If colorful Then
                        Console.ForegroundColor = color
                    End If
                ElseIf mode = errorHandle.displayMode.msgbox Then
                    ' logOnly matches neither branch, so nothing is displayed in that mode.
                    MsgBox(errmsg)
                End If
            End If
            ' The empty Then branch means a default log file is opened only when no stream exists
            ' yet and autologfile is True.
            If Not (fileStream Is Nothing) OrElse Not autologfile Then
            Else
                initial(defaultLogFilename(), errorHandle.errorHandle.fileNameSuffix)
            End If
            If Not (fileStream Is Nothing) Then
                ' A stream that can no longer be written is replaced by a new file with the
                ' critical suffix; initial closes the old stream first.
                If Not fileStream.CanWrite() Then
                    initial(defaultLogFilename(), criticalFilenameSuffix)
                End If
                If fileStream.CanWrite() Then
                    ret = encoding.encoding.utf8.GetBytes(errmsg)
                    fileStream.Write(ret, 0, ret.Length)
                    fileStream.Write(newline.newline.utf8.data, 0, newline.newline.utf8.size)
                    ' A Static variable is shared by every call of this procedure, and the
                    ' SyncLock guards it. It wraps to zero at Long.MaxValue so the increment never
                    ' overflows.
                    Static flushcount As Long = 0
                    flushcount += 1
                    If flushcount = Long.MaxValue Then
                        flushcount = 0
                    End If
                    ' With the default flushtimes of 16, the stream is flushed after writes 16,
                    ' 32, 48 and so on; a value of 0 or less turns off this explicit flushing.
                    If flushtimes > 0 AndAlso flushcount Mod flushtimes = 0 Then
                        fileStream.Flush()
                    End If
                End If
            End If
        End SyncLock
    End Sub
End Module

Namespace errorHandle
    ''' <summary>
    ''' Values 1 to 8 follow errorTypeChar; the other names are the callers' words for the same values.
    ''' </summary>
    Public Enum errorType
        application = 1
        critical
        exclamation
        information
        system
        warning
        user
        other
        ''' <summary>
        ''' Aliases share the numeric value of their base name, so for example fatal and critical
        ''' compare equal and pick the same type character and colour.
        ''' </summary>
        program = application
        fatal = critical
        fatalError = critical
        [error] = critical
        err = critical
        litCritical = exclamation
        noncriticalError = exclamation
        debug = information
        notice = information
        litInfo = information
        runtime = system
        interaption = system
        litWarning = warning
    End Enum

    Public Enum displayMode
        console
        msgbox
        logOnly
    End Enum

    Public Module errorHandle
        ''' <summary>
        ''' Position equals errorType value; the leading and trailing "_" pad indexes 0 and 9 so
        ''' values 1 to 8 index directly.
        ''' </summary>
        Public Const errorTypeChar As String = "_aceiswuo_"
        ''' <summary>
        ''' Also the split point for breakupErrMsg, so changing it changes how both sides read a
        ''' line.
        ''' </summary>
        Public Const seperator As String = ", "
        Public Const fileNameSuffix As String = ".errorHandle.log"
        Public Const criticalFilenameSuffix As String = ".critical.log"
        ''' <summary>
        ''' Evaluated once, when the module first initialises, so its time is fixed for the life of
        ''' the process.
        ''' </summary>
        Public ReadOnly defaultLogFilename As String = ".\log\" + applicationSign() + "_" + shortTime("_", "-", ":")

        Public Sub flush()
            If Not (fileStream Is Nothing) Then
                fileStream.Flush()
            End If
        End Sub

        ''' <summary>
        ''' Because of On Error Resume Next, a failure in any step (closing the old stream, creating
        ''' the directory, opening the file) is skipped silently and the next step still runs.
        ''' </summary>
        Public Sub initial(ByVal fileName As String, Optional ByVal suffix As String = fileNameSuffix)
            On Error Resume Next
            If Not (fileStream Is Nothing) Then

                fileStream.Flush()
                fileStream.Close()
                fileStream.Dispose()
            End If
            ' The suffix is added before fixFileName strips characters that invalidPathChar
            ' rejects, so it is cleaned as well.
            fileName += suffix
            fixFileName(fileName)
            Dim dirName As String = Nothing
            ' The directory is resolved against the current directory, which assumes fileName is
            ' relative, such as the ".\log\..." default.
            dirName = IO.Path.GetDirectoryName(IO.Directory.GetCurrentDirectory() + "\" + fileName)
            If Not IO.Directory.Exists(dirName) Then
                IO.Directory.CreateDirectory(dirName)
            End If
            ' Opened in Append mode, so earlier log content is kept; FileShare.Read lets other
            ' processes read the file while it is being written.
            fileStream = New autoflushFileStream(fileName, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
        End Sub

        ''' <summary>
        ''' Sets the display mode that the short raiseError overload uses.
        ''' </summary>
        Public Sub initial(ByVal newMode As displayMode)
            mode = newMode
        End Sub

        Public Sub finalize()
            If Not (fileStream Is Nothing) Then
                fileStream.Flush()
                fileStream.Close()
                fileStream.Dispose()
                ' Resetting to Nothing lets a later raiseError with autologfile open a new default
                ' log.
                fileStream = Nothing
            End If
        End Sub

        Public colorful As Boolean = True
        Public fileStream As autoflushFileStream
        Public mode As displayMode
        Public skipErrorType As String = ""
        Public flushtimes As Long = 16

        ''' <summary>
        ''' Module constructor, run on first access to this module. Outside debug mode it registers
        ''' a handler so that an unhandled exception flushes and closes the log.
        ''' </summary>
        Sub New()
            If Not isdebugmode() Then
                registerUnhandledException(AddressOf unhandledException)
            End If
        End Sub

        Friend Sub unhandledException(ByVal ex As Exception)
            finalize()
        End Sub
    End Module
End Namespace
