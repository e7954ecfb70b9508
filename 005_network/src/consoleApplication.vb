' Supports console programs: it chooses console or file streams from an argument, runs external
' commands with their input and output routed through temporary files, brings the shared services
' up and down, and serializes writes to the console. startmainBase must run before work begins and
' finishmainBase at the end, which stops the services in the reverse order they were started. The
' console writes in this module all take one module-wide mutex, so lines from different threads do
' not interleave.
Option Explicit On
Option Strict On
Imports System.Threading

Public Module consoleApplication
    ''' <summary>
    ''' An argument equal to this string means the console instead of a file name, for the input and
    ''' output helpers and as the default shell IO marker in ShellEx.
    ''' </summary>
    Public Const consoleIOArgument As String = "/-"
    Public unhandledExceptionHandler As unhandledException.UnhandledExceptionDelegate = Nothing

    Public errorhandleflushTimer3Index As New System.Guid

    ''' <summary>
    ''' When infile or outfile equals shellIOIdentify, a GUID-named file in the current directory
    ''' stands in for it. Console input is first copied into the input file, the placeholders in cmd
    ''' are replaced by the real names, the command runs, and the output file is echoed to the
    ''' console; both temporary files are deleted afterwards. A cancel signal stops the copying
    ''' loops and skips running the command. On Error Resume Next makes any failing step move on to
    ''' the next statement.
    ''' </summary>
    Public Function ShellEx(ByVal cmd As String, ByVal infile As String, ByVal outfile As String, Optional ByVal infileIdentify As String = ShellExDefault.infileIdentify, Optional ByVal outfileIdentify As String = ShellExDefault.outfileIdentify, Optional ByVal shellIOIdentify As String = consoleIOArgument, Optional ByVal style As AppWinStyle = AppWinStyle.MinimizedFocus, Optional ByVal wait As Boolean = False, Optional ByVal timeout As Integer = -1) As Integer
        'if infile or outfile is a identify, create a file
        On Error Resume Next 'goto does not work
        Dim realinfile As String = Nothing
        Dim realoutfile As String = Nothing

        If infile = shellIOIdentify Then
            realinfile = createGUID()

            Dim writer As System.IO.TextWriter = Nothing

            writer = New IO.StreamWriter( _
                        New IO.FileStream(realinfile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read))

            Dim tmpstr As String = Nothing
            tmpstr = Console.ReadLine()
            Do While (tmpstr IsNot Nothing) AndAlso (consoleCancelKeyHandle.consoleExtSignal() = False)
                writer.WriteLine(tmpstr)
                tmpstr = Console.ReadLine()
            Loop
            streamhandle.closestream(writer)
        Else
            realinfile = infile
        End If

        If consoleCancelKeyHandle.consoleExtSignal() = False Then
            If outfile = shellIOIdentify Then
                realoutfile = createGUID()
            Else
                realoutfile = outfile
            End If

            cmd = cmd.Replace(infileIdentify, realinfile)
            cmd = cmd.Replace(outfileIdentify, realoutfile)
            ShellEx = Shell(cmd, AppWinStyle.Hide, wait, timeout)

            If outfile = shellIOIdentify Then
                Dim reader As System.IO.TextReader = Nothing

                reader = New IO.StreamReader( _
                            New IO.FileStream(realoutfile, IO.FileMode.Open, IO.FileAccess.Read))

                Dim tmpstr As String = Nothing
                tmpstr = reader.ReadLine()
                Do While (tmpstr IsNot Nothing) AndAlso (consoleCancelKeyHandle.consoleExtSignal() = False)
                    Console.WriteLine(tmpstr)
                    tmpstr = reader.ReadLine()
                Loop
                streamhandle.closestream(reader)

                IO.File.Delete(realoutfile)
            End If
        End If

        If infile = shellIOIdentify Then
            IO.File.Delete(realinfile)
        End If
    End Function

    Public Function initialInput(ByVal argument As String, ByRef input As System.IO.TextReader) As Boolean
        On Error Resume Next 'goto does not work
        If strsame(argument, consoleIOArgument, False) = True Then
            input = Console.In
        Else
            ' FileShare.ReadWrite lets other processes keep writing the file while it is read; the
            ' result is True when input holds a reader.
            input = New System.IO.StreamReader(New System.IO.FileStream(argument, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
        End If

        Return (input IsNot Nothing)
    End Function

    Public Function initialOutput(ByVal argument As String, ByRef output As System.IO.TextWriter) As Boolean
        On Error Resume Next 'goto does not work
        If strsame(argument, consoleIOArgument, False) = True Then
            output = Console.Out
        Else
            ' FileMode.Create truncates an existing file, and other processes may read it while it
            ' is being written.
            output = New System.IO.StreamWriter(New System.IO.FileStream(argument, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.Read))
        End If

        Return (output IsNot Nothing)
    End Function

    ''' <summary>
    ''' Registers the cancel handler, opens the error log and starts destructor; the unhandled
    ''' exception handler is hooked only outside debug mode.
    ''' </summary>
    Public Sub startmainBase()
        consoleCancelKeyHandle.registerConsoleExtHandle(Nothing)
        errorHandle.errorHandle.initial(defaultLogFilename(), errorHandle.errorHandle.fileNameSuffix)
        If isdebugmode() = False Then
            unhandledException.registerUnhandledException(unhandledExceptionHandler)
        End If
        destructor.start()
    End Sub

    Public Sub startmainBase(ByVal unhandledExceptHandler As unhandledException.UnhandledExceptionDelegate)
        unhandledExceptionHandler = unhandledExceptHandler
        startmainBase()
    End Sub

    Public Sub finishmainBase()
        destructor.stop()
        errorHandle.errorHandle.finalize()
        consoleCancelKeyHandle.consoleExtHandleFinish()
    End Sub

    Private mutex As System.Threading.Mutex = Nothing

    ''' <summary>
    ''' The module constructor creates the mutex before any member of the module is first used.
    ''' </summary>
    Sub New()
        mutex = New System.Threading.Mutex()
    End Sub

    ''' <summary>
    ''' The mutex belongs to the thread that waits on it, so each lock must be released by the same
    ''' thread; a thread that already holds it can lock again as long as it releases as many times.
    ''' </summary>
    Public Sub lockConsoleOutput()
        assert(mutex.WaitOne(), _
                "cannot lock console mutex.")
    End Sub
    Public Sub releaseConsoleOutput()
        mutex.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Error output uses the same mutex as normal output, so writes to the two streams are also
    ''' serialized against each other.
    ''' </summary>
    Public Sub lockConsoleErrorOutput()
        lockConsoleOutput()
    End Sub
    Public Sub releaseConsoleErrorOutput()
        releaseConsoleOutput()
    End Sub

    Public Sub writeConsole(ByVal s As String)
        lockConsoleOutput()
        Console.Write(s)
        releaseConsoleOutput()
    End Sub
    Public Sub writeConsoleError(ByVal s As String)
        lockConsoleErrorOutput()
        Console.Error.Write(s)
        releaseConsoleErrorOutput()
    End Sub

    Public Sub writeConsoleline(ByVal s As String)
        writeConsole(s & newline.newline.incode())
    End Sub
    Public Sub writeConsoleErrorline(ByVal s As String)
        writeConsoleError(s & newline.newline.incode())
    End Sub
End Module
