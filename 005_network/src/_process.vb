' Finds running processes by name, keeps a single copy of the current program, and starts or stops
' external processes. startprocess first hands any existing Process to closeProcess, then fills a
' new Process's StartInfo and starts it. closeProcess packs the process and wait time into a
' closeProcessInfo and runs closeProcessImpl, either on a new thread or inline. closeProcessImpl
' asks the process to close its main window, waits, and kills it if it is still running.
' processPriority maps a priority name to a ProcessPriorityClass.
imports System.IO
imports System.Windows.Forms

''' system process util class
Public Module _process
    Public Const defaultCloseProcessWaittime As Int32 = 30000

    ''' <summary>
    ''' GetProcessesByName matches bare process names, so the argument is first passed through
    ''' file_directory.filename.
    ''' </summary>
    Public Function findapplication(ByVal appname As String) As System.Diagnostics.Process()
        appname = file_directory.filename(appname)

        Return System.Diagnostics.Process.GetProcessesByName(appname)
    End Function

    Public Function existingInstance(Optional ByVal twoInstancesAsExpected As Boolean = True) As Boolean
        Dim answer As Process() = Nothing

        answer = findapplication(Diagnostics.Process.GetCurrentProcess.ProcessName)
        If twoInstancesAsExpected = True Then
            _debug.assert(answer.Length <= 2, "already have more then two instances?")
        End If

        ' Two or more matches mean another copy runs.
        Return answer.Length >= 2
    End Function

    ''' <summary>
    ''' Unlike the overload above, the current process is not among the matches unless it has the
    ''' same name, so one match is enough.
    ''' </summary>
    Public Function existingInstance(ByVal appname As String) As Boolean
        Dim answer As Process() = Nothing

        answer = findapplication(appname)

        Return answer.Length >= 1
    End Function

    Public Sub keepOneInstance()
        If existingInstance() = True Then
            'i am already exist
            forceQuit(0)
        End If
    End Sub

    ''' <summary>
    ''' Application.Exit only asks the message loops to end, so Environment.Exit follows to end the
    ''' process with extCode, which defaults to -1.
    ''' </summary>
    Public Sub forceQuit(Optional ByVal extCode As Int32 = -1)
        Application.Exit()
        Environment.Exit(extCode)
    End Sub

    Public Class closeProcessInfo
        Public proc As Process = Nothing
        Public waittime As Int32 = defaultCloseProcessWaittime
    End Class

    ''' <summary>
    ''' Takes Object so it can serve as a thread start routine. On Error Resume Next lets a failing
    ''' step fall through to the next statement instead of ending the thread.
    ''' </summary>
    Friend Sub closeProcessImpl(ByVal obj As Object)
        On Error Resume Next
        Dim nfo As closeProcessInfo = Nothing

        nfo = convertor.convertor.cast(Of closeProcessInfo)(obj, False)
        If nfo Is Nothing = False Then
            Dim waittime As Int32 = defaultCloseProcessWaittime
            Dim proc As Process = Nothing

            waittime = nfo.waittime
            proc = nfo.proc
            If waittime < 0 Then
                _errorHandle.raiseError("cannot wait for a navigate time, " + Convert.ToString(waittime) + ", use default value.", _
                                        errorHandle.errorType.warning, ChrW(0), False, 0)
                ' A negative wait time is reported as a warning and replaced with 30000 ms.
                waittime = defaultCloseProcessWaittime
            End If
            If proc Is Nothing = False Then
                ' CloseMainWindow returns False when the close message cannot be sent, for example
                ' when the process has no main window, so that case goes straight to Kill.
                If proc.CloseMainWindow = True Then
                    proc.WaitForExit(waittime)
                    If proc.HasExited = False Then
                        _errorHandle.raiseError("process " + proc.StartInfo.FileName + " cannot be close within " + Convert.ToString(waittime) + "ms, force kill.", _
                                                errorHandle.errorType.information, ChrW(0), False, 0)
                        proc.Kill()
                    End If
                Else
                    _errorHandle.raiseError("failed to send CloseMainWindow message to process " + proc.StartInfo.FileName + ", force kill.", _
                                            errorHandle.errorType.information, ChrW(0), False, 0)
                    proc.Kill()
                End If

                ' Releases this Process object's handle on the process; it does not end the
                ' process.
                proc.Close()
            End If
        End If
    End Sub

    Public Sub closeProcess(ByRef proc As Process, _
                            Optional ByVal waittime As Int32 = defaultCloseProcessWaittime, _
                            Optional ByVal [async] As Boolean = True)
        Dim nfo As closeProcessInfo = Nothing

        nfo = New closeProcessInfo
        nfo.proc = proc
        nfo.waittime = waittime
        ' With async set, each call starts its own thread, and the caller does not wait for the
        ' close.
        If [async] = True Then
            Dim Tclose As System.Threading.Thread = Nothing

            Tclose = New System.Threading.Thread(AddressOf closeProcessImpl)
            Tclose.Start(nfo)
        Else
            closeProcessImpl(nfo)
        End If
    End Sub

    Public Function startprocess(ByRef proc As Process, _
                                 ByVal app As String, _
                                 ByVal argument As String) As Boolean
        'if there is a process exist, try to close it first
        If proc Is Nothing = True Then
            proc = New Process
        Else
            ' Uses the asynchronous default, so this returns before the old process has exited;
            ' the old object goes to the close thread and a new one starts the new process.
            closeProcess(proc)
            proc = New Process
        End If

        ' A relative name is resolved against the current directory, e.g. "tools\a.exe" becomes an
        ' absolute path under it.
        If Path.IsPathRooted(app) = False Then
            'it must be a relative pathname
            proc.StartInfo.FileName = Path.GetFullPath(app)
        Else
            ' String implements ICloneable, so _clone.copy goes through Clone; the property is
            ' passed ByRef, so VB writes the result back through its setter.
            _clone.copy(proc.StartInfo.FileName, app)
        End If

        _clone.copy(proc.StartInfo.Arguments, argument)
        ' The working directory comes from app as given, not from the resolved full path.
        proc.StartInfo.WorkingDirectory = file_directory.getparentpath(app)
        Return proc.Start()
    End Function

    Public Function processPriority(ByVal pri As String) As ProcessPriorityClass
        If stringUtils.strsame(pri, "idle", False) Then
            Return ProcessPriorityClass.Idle
        ElseIf stringUtils.strsame(pri, "belownormal", False) Then
            Return ProcessPriorityClass.BelowNormal
        ElseIf stringUtils.strsame(pri, "abovenormal", False) Then
            Return ProcessPriorityClass.AboveNormal
        ElseIf stringUtils.strsame(pri, "high", False) Then
            Return ProcessPriorityClass.High
        ElseIf stringUtils.strsame(pri, "realtime", False) Then
            Return ProcessPriorityClass.RealTime
        Else
            ' Any name not matched above, including Nothing, gives Normal, e.g. "low" returns
            ' Normal.
            Return ProcessPriorityClass.Normal
        End If
    End Function
End Module
