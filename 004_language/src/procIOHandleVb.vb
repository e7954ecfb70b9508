Imports std

''' <summary>
''' read process redirect io stream/buffer.
''' make the output,input,... read-write more easy,asynchronous.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class procIOHandleBase

    ''' <summary>
    ''' 2 ^ 14 = 16384 characters.
    ''' </summary>
    Public Const maxBuffLen As Integer = 2 ^ 14 'the max length of memory buffer.

    ''''

    'focus.
    Protected Friend _bufflen As Integer
    Protected Friend _errorThread As Threading.Thread
    Protected Friend _outputThread As Threading.Thread
    Protected Friend _errorInThread As Threading.Thread
    Protected Friend _outputInThread As Threading.Thread
    Protected Friend _outstream As circle(Of Char)
    Protected Friend _errstream As circle(Of Char)

    '#event trigger handler.
    ''' <summary>
    ''' the handler delegate of the receive use the event
    ''' </summary>
    ''' <param name="s">indicate the written content</param>
    ''' <param name="exited">if clear is true, indicate the proc was eixted</param>
    ''' <remarks>content is the total content, the delegate will clear the list</remarks>
    Public Event outputReceive(ByVal s As String, ByVal exited As Boolean)

    ''' <summary>
    ''' the handler delegate of the receive use the event
    ''' </summary>
    ''' <param name="s">indicate the written content</param>
    ''' <param name="exited">if clear is true, indicate the proc was eixted</param>
    ''' <remarks>content is the total content, the delegate will clear the list</remarks>
    Public Event errorReceive(ByVal s As String, ByVal exited As Boolean)

    '#
    '#process.
    Protected Friend WithEvents _proc As Process
    Public Overridable Property process() As Process
        Get
            Return _proc
        End Get
        Set(ByVal value As Process)
            _proc = value
        End Set
    End Property

    '#buff.
    ''' <summary>
    ''' the max memory length of error/output steam list and ouput thread.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property bufflen() As Integer
        Get
            Return _bufflen
        End Get
        Set(ByVal value As Integer)

            ' Out-of-range values fall back to the maximum, e.g. -1 or 20000 become 16384, while
            ' 100 stays 100.
            If (value < 0 Or value >= maxBuffLen) Then
                _bufflen = maxBuffLen
            Else
                _bufflen = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads _proc once, since process_Exited may clear it between a test and a use.
    ''' </summary>
    Protected Friend Function running() As Boolean
        Dim p As Process = _proc
        Return p IsNot Nothing AndAlso Not p.HasExited
    End Function

    '#normal do raiseerror thread.
    ''' <summary>
    ''' a tool thread do the error handle, hide the rubbish interface of process IO.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub errorHandle()

        Dim list As Char()
        list = Nothing

        ' Runs only while the process is alive. Each drained chunk is raised with exited False,
        ' and whatever remains after exit is sent by process_Exited with exited True.
        While running()

            If (Not _errstream.empty()) Then

                assert(_errstream.pop_front(list, 0, -1, False), "_errstream.pop_front() returns false.")
                RaiseEvent errorReceive(New String(list), False)
            Else
                ' Polls every waittime ms when there is nothing to send.
                sleep(waittime)
            End If
        End While
    End Sub

    ''' <summary>
    ''' a tool thread do the output handle, hide the rubbish interface of process IO.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub outputHandle()

        Dim list As Char()
        list = Nothing

        While running()

            If (Not _outstream.empty()) Then

                assert(_outstream.pop_front(list, 0, -1, False), "_outstream.pop_front() returns false.")
                RaiseEvent outputReceive(New String(list), False)
            Else
                sleep(waittime)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Pipe reader: moves one character at a time from standard error into the buffer until the
    ''' process is gone.
    ''' </summary>
    Protected Friend Sub errorInHandle()

        Dim c As Char
        While running()

            If (readErrorChar(c)) Then

                ' A refused character is retried after waittime ms until the buffer takes it, so
                ' it is delayed rather than dropped.
                While (Not _errstream.push_back(c, False))
                    sleep(waittime)
                End While
            Else
                sleep(waittime)
            End If
        End While
    End Sub

    Protected Friend Sub outputInHandle()

        Dim c As Char
        While running()

            If (readOutputChar(c)) Then

                While (Not _outstream.push_back(c, False))
                    sleep(waittime)
                End While
            Else
                sleep(waittime)
            End If
        End While
    End Sub

    Protected Friend Sub initial()

        _proc = Nothing
        _bufflen = maxBuffLen

        _outstream = New circle(Of Char)
        _errstream = New circle(Of Char)
    End Sub

    Public Sub input(ByRef s As String)

        assert(Not _proc Is Nothing, "_proc is nothing, cannot input.")
        writeInput(s)
    End Sub

    Public Sub start()

        If (_proc Is Nothing) Then raiseError(
        "_proc is nothing, cannot start. [exited before start?]", Global.errorHandle.errorType.critical, ChrW(0), False, 0)

        ' Needed for the Exited event, which drives process_Exited and so the final delivery.
        _proc.EnableRaisingEvents = True

        ' Cleared before the threads start so nothing left over from the previous process is
        ' reported.
        _outstream.clear()
        _errstream.clear()

        ' Two drainers raise events from the buffers, and two readers fill the buffers from the
        ' pipes.
        _errorThread = New Threading.Thread(AddressOf Me.errorHandle)
        _outputThread = New Threading.Thread(AddressOf outputHandle)

        _errorThread.Start()
        _outputThread.Start()

        _errorInThread = New Threading.Thread(AddressOf errorInHandle)
        _outputInThread = New Threading.Thread(AddressOf outputInHandle)

        _errorInThread.Start()
        _outputInThread.Start()
    End Sub

    Public Sub [stop]()

        '<comment>do not close the redirect until process exit.</comment>
        ' After process_Exited has run, _proc is Nothing and there is nothing to wait for.
        Dim p As Process = _proc
        If p IsNot Nothing Then p.WaitForExit()
    End Sub

    Public Sub New()

        Call Me.initial()
    End Sub

    ''' <summary>
    ''' Polling interval in milliseconds for all four threads.
    ''' </summary>
    Public waittime As Long = 100
    Protected MustOverride Function readOutputChar(ByRef c As Char) As Boolean
    Protected MustOverride Function readErrorChar(ByRef c As Char) As Boolean
    Protected MustOverride Function readOutputToEnd(ByRef s As String) As Boolean
    Protected MustOverride Function readErrorToEnd(ByRef s As String) As Boolean
    Protected MustOverride Sub writeInput(ByRef s As String)

    Protected MustOverride Sub closeOutput()
    Protected MustOverride Sub closeError()

    Private Sub process_Exited(ByVal sender As Object, ByVal e As EventArgs) Handles _proc.Exited

        ' Runs once per process. It reads what is left on both streams, closes them, and clears
        ' _proc so the four loops end.
        On Error Resume Next
        Dim ss As String = ""
        Dim sout As String = ""

        'send final message.

        Call readErrorToEnd(ss)
        Call readOutputToEnd(sout)

        Call closeError()
        Call closeOutput()

        _proc = Nothing

        ' Remainders are pushed and popped in one go, so each final event carries all the text
        ' still buffered.
        assert(_errstream.push_back(ss.ToCharArray, 0, -1, True), "_errstream.push_back() returns false.")
        assert(_outstream.push_back(sout.ToCharArray, 0, -1, True), "_outstream.push_back() returns false.")

        '<comment>output the content until exited.</comment>
        Dim s As Char()
        s = Nothing

        ' The error event is raised before the output event because the context's output handler
        ' waits until error output is finished.
        assert(_errstream.pop_front(s, 0, -1, False), "_errstream.pop_front() returns false.")
        RaiseEvent errorReceive(New String(s), True)

        assert(_outstream.pop_front(s, 0, -1, False), "_outstream.pop_front() returns false.")
        RaiseEvent outputReceive(New String(s), True)
    End Sub
End Class

''' <summary>
''' the derived class wrap the process output and error 
''' </summary>
''' <remarks></remarks>
Public Class procIOHandle : Inherits procIOHandleBase

    Public Overrides Property process() As Process
        Get
            Return MyBase.process
        End Get
        Set(ByVal value As Process)
            MyBase.process = value

            ' Stream redirection requires UseShellExecute to be False. These settings must be
            ' applied before the process is started.
            _proc.StartInfo.UseShellExecute = False

            _proc.StartInfo.RedirectStandardInput = True
            _proc.StartInfo.RedirectStandardOutput = True
            _proc.StartInfo.RedirectStandardError = True
        End Set
    End Property

    Protected Overrides Sub closeError()
        _proc.StandardError.Close()
    End Sub

    Protected Overrides Sub closeOutput()
        _proc.StandardOutput.Close()
    End Sub


    Protected Overrides Function readErrorChar(ByRef c As Char) As Boolean

        Try
            ' Read returns -1 at end of stream, and Convert.ToChar throws on it, so the method
            ' returns False and the reader sleeps. Each stream is read under its own lock, so the
            ' reader thread and process_Exited never read it at once.
            SyncLock _proc.StandardError
                c = Convert.ToChar(_proc.StandardError.Read())
            End SyncLock
            Return True
        Catch
            Return False
        End Try
    End Function

    Protected Overrides Function readOutputChar(ByRef c As Char) As Boolean

        Try
            SyncLock _proc.StandardOutput
                c = Convert.ToChar(_proc.StandardOutput.Read())
            End SyncLock
            Return True
        Catch
            Return False
        End Try
    End Function

    Protected Overrides Sub writeInput(ByRef s As String)

        _proc.StandardInput.Write(s)
    End Sub

    Protected Overrides Function readErrorToEnd(ByRef s As String) As Boolean

        Try
            SyncLock _proc.StandardError
                s = _proc.StandardError.ReadToEnd()
            End SyncLock
            Return True
        Catch
            Return False
        End Try
    End Function

    Protected Overrides Function readOutputToEnd(ByRef s As String) As Boolean

        Try
            SyncLock _proc.StandardOutput
                s = _proc.StandardOutput.ReadToEnd()
            End SyncLock
            Return True
        Catch
            Return False
        End Try
    End Function
End Class
