Imports System.Threading
Imports System.Windows.Forms
Imports std

''' <summary>
''' context of the process.
''' <comment>it averages the invoke and output handle with the initialIOHandle and finishoutput.</comment>
''' </summary>
''' <remarks></remarks>
Public MustInherit Class procContextBase

    ''' <summary>
    ''' the default const values of procContextBase.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class def

        Public Const idletime As Double = 500
    End Class

    Protected Friend _proc As Process

    Public idletime As Double

    Protected Friend WithEvents _iohandle As procIOHandleBase

    Protected Friend WithEvents _envhandle As procEnvHandle

    Protected Friend _errout As String

    Protected Friend _errfinish As Boolean

    ''' <summary>
    ''' cache the environments.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend _envs As map(Of String, String)

    ''' <summary>
    ''' a constant string, the prefix of the error output.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const errprefix As String = "stderr, "

    'the default environments' (default, any process derived should override).
    ''' <summary>
    ''' the default environments' name (default, any process derived should override the enlarged names).
    ''' </summary>
    ''' <remarks></remarks>
    Public Class defenvname
        '<comment>its value may be override or enlarged by the derived process.</comment>

        Public Const cmdprefix As String = "cmd_prefix"
        Public Const processPriority As String = "process_priority"
        Public Const inheritenv As String = "inherit_env"
        Public Const username As String = "username"
        Public Const password As String = "password"
        Public Const domain As String = "domain"
    End Class

    ''' <summary>
    ''' the default environments' value (default, any process derived should override the enlarged names's default values).
    ''' </summary>
    ''' <remarks></remarks>
    Public Class defenvvalue
        '<comment>its value may be override or enlarged by the derived process.</comment>

        Public Const cmdprefix As String = ""
        Public Const processPriority As String = "normal"
        Public Const inheritenv As Boolean = True
        Public Const username As String = ""
        Public Const password As String = ""
        Public Const domain As String = ""
    End Class

    Public Function errout() As String
        Return _errout
    End Function

    Public Function errfinish() As Boolean
        Return _errfinish
    End Function

    Public Function proc() As Process
        Return _proc
    End Function

    ''' <summary>
    ''' An exited process is dropped here, so once this returns False, proc() also returns Nothing.
    ''' </summary>
    Public Function isProcAlive() As Boolean
        On Error Resume Next
        If ((_proc Is Nothing) OrElse (_proc.HasExited)) Then
            _proc = Nothing
        End If
        Return Not _proc Is Nothing
    End Function

    Protected Friend Function createProcess(ByVal cmd As String, ByVal args As vector(Of String)) As Boolean
        If (args Is Nothing) Then
            Dim sargs(-1) As String
            Return createProcess(cmd, sargs)
        End If

        Return createProcess(cmd, args.dataSeries)
    End Function

    Protected Friend Function createProcess(ByVal cmd As String, ByVal args() As String) As Boolean

        Dim cp_name As String

        On Error Resume Next

        ' Precondition: no process may still be running when a new one is created.
        assert(Not isProcAlive(), "_proc is running.")

        ' Stopping the io handle blocks until the previous process has exited. The env handle's
        ' mutex is closed here and recreated by start below.
        _iohandle.stop()
        _envhandle.stop()

        '''' various errorhandle may be throwed.

        'local member attribute.
        _errout = vbNullString
        _errfinish = False
        _proc = New Process

        If ((args IsNot Nothing) AndAlso (args.Length > 0)) Then
            _proc.StartInfo.Arguments = strcombine(args, " ")
        End If

        ' Assigning the process to the io handle sets up its stream redirection, which has to be
        ' in place before Start is called.
        _iohandle.process = _proc

        _envhandle.start()
        ' With inherit_env true, stored values are applied without overwriting, so a variable
        ' already inherited from this process keeps its inherited value. With false, the stored
        ' values replace it.
        If (getallenvs(_envs)) Then

            Dim concurrent As Boolean = Convert.ToBoolean(_envs.data(defenvname.inheritenv))

            procEnvHandle.setenvs(_proc, _envs, Not concurrent)
        End If

        'set cmd.
        cp_name = _envs.data(defenvname.cmdprefix)
        If Not isemptystring(cp_name) Then
            _proc.StartInfo.FileName = cp_name
            _proc.StartInfo.Arguments = cmd & " " & _proc.StartInfo.Arguments
        Else
            _proc.StartInfo.FileName = cmd
        End If

        Dim uname As String
        uname = _envs.data(defenvname.username)
        ' Credentials are applied only when a username is stored. The password is copied character
        ' by character into a SecureString, and an empty password gives an empty one.
        If Not isemptystring(uname) Then

            _proc.StartInfo.UserName = uname

            Dim password As System.Security.SecureString = Nothing
            Dim i As Integer

            password = New System.Security.SecureString()

            Dim spassword As String
            spassword = _envs.data(defenvname.password)
            For i = 0 To strlen(spassword) - 1
                password.AppendChar(spassword(i))
            Next

            _proc.StartInfo.Password = password

            Dim domain As String
            domain = _envs.data(defenvname.domain)
            _proc.StartInfo.Domain = domain
        End If

        ' On failure the arguments are listed with a trailing space each, or "[none]". _proc is
        ' cleared so the context counts as idle again.
        If Not _proc.Start() Then

            Dim sargs As String = Nothing
            If (Not args Is Nothing AndAlso (args.Length <> 0)) Then
                Dim i As Integer
                For i = 0 To args.Length - 1
                    sargs &= args(i) & " "
                Next
            Else
                sargs = "[none]"
            End If

            If Not output("failed to start process, cmd = " & cmd & ", args() = " & sargs) Then
                raiseError("output returns false.", errorHandle.errorType.warning, ChrW(0), False, 0)
            End If

            _proc = Nothing
            Return False
        End If


        ' The priority can only be set after Start, because PriorityClass needs a running process.
        Dim priority As String
        priority = _envs.data(defenvname.processPriority)
        _proc.PriorityClass = processPriority(priority)

        ' The stream threads start last, once the process is running with its streams redirected.
        _iohandle.start()

        Return True
    End Function

    Public Function handleInput(ByVal s As String) As Boolean

        'process input.
        Dim e As KeyEventArgs = Nothing

        ' A recognised special key is always consumed. Only a terminate key with a live process
        ' kills it, waiting up to 30000 ms; any other case just finishes the output.
        If (depackSpecialKey(s, e)) Then

            If (isTerminateKey(e)) Then
                If (isProcAlive()) Then
                    ' Sent with exited False, so finishing is left to the exit path raised by the
                    ' io handle.
                    _iohandle_outputReceive(
                        "kill process by user input [ctrl+Q]" & newline.newline.incode(), False)
                    _process.closeProcess(_proc, defaultCloseProcessWaittime, True)
                Else
                    finishoutput()
                End If
            Else
                finishoutput()
            End If

            Return True
        End If

        '#special : create processes should be checked, invoke createprocess not input.
        If (isProcAlive()) Then

            Return input(s)
        Else
            Dim sv As vector(Of String) = Nothing
            Dim rv As vector(Of String) = Nothing

            kickNewlineChar(s)
            strsepar(s, " ", sv, """", True, False)

            ' Input with no tokens starts nothing and returns False.
            If (sv.size > 0) Then

                rv = New vector(Of String)
                Dim i As Integer
                For i = 1 To sv.size - 1
                    rv.push_back(sv(i))
                Next

                '#fixed bug : remove ""(text display, double quote).
                Dim vr As vector(Of String) = sv
                Dim j As Integer
                j = 0
                Dim var As String
                var = vr(j)
                kickLeft(var, """")
                vr(j) = var

                vr = sv
                j = 0
                var = vr(j)
                kickRight(var, """")
                vr(j) = var

                '#report an error using createProcess. [no errorHandle is here].
                If Not createProcess(sv(0), rv) Then
                    finishoutput()
                    Return False
                End If

                Return True
            Else

                Return False
            End If
        End If
    End Function

    Public Function input(ByVal s As String) As Boolean
        assert(isProcAlive(), "_proc exited or not start yet.")

        Call _iohandle.input(s)
        Return True
    End Function

    ''' <summary>
    ''' Called from the constructor, so an override runs before the derived class's constructor
    ''' body.
    ''' </summary>
    Public Overridable Sub initial()

        _proc = Nothing

        _envhandle = New procEnvHandle()
        idletime = def.idletime
        _envs = New map(Of String, String)

        initialIOHandle()
    End Sub

    Public Sub New()

        Call Me.initial()
    End Sub

    Private Sub _iohandle_errorReceive(ByVal s As String, ByVal exited As Boolean) _
    Handles _iohandle.errorReceive

        ' Error text is scanned for environment lines and also accumulated, so it can be printed
        ' once when the process exits.
        If Not isemptystring(s) Then

            Call _envhandle.envoutputReceive(s, exited)
            _errout &= s
        End If

        If (exited) Then

            If Not isemptystring(_errout) Then
                ' e.g. accumulated "boom" is printed as "stderr, boom".
                _errout = errprefix & _errout
                Call output(_errout)
            End If

            _errfinish = True
        End If
    End Sub

    Private Sub _iohandle_outputReceive(ByVal s As String, ByVal exited As Boolean) _
    Handles _iohandle.outputReceive

        If Not isemptystring(s) Then Call output(s)

        ' Finishing waits until the error side has reported, pumping messages every idletime ms
        ' (500 by default). The io handle raises the final error event before the final output
        ' event, so this wait is normally short.
        If (exited) Then

            '<comment>std/win32 support raiseerror in multiply thread by message loop add,
            'if console try to follow instead DoEvents or direct call arg.invoke
            '(there are various interface:
            'Application.DoEvents/Application.Run/Application.Idle/...navigate).</comment>

            While (Not _errfinish)

                Application.DoEvents()
                sleep(idletime)
            End While

            Call finishoutput()
        End If
    End Sub

    Private Sub _envhandle_environmentChanged(ByVal env As pair(Of String, String)) _
    Handles _envhandle.environmentChanged

        ' Environment lines printed by the program are stored through the derived setenv.
        Call setenv(env.first, env.second)
    End Sub

    Private Sub _envhandle_environmentRequired(ByRef envs As map(Of String, String)) _
    Handles _envhandle.environmentRequired

        getallenvs(envs)
    End Sub

    Public MustOverride Function getallenvs(ByRef envs As map(Of String, String)) As Boolean

    Public MustOverride Function getenv(ByVal name As String, ByRef value As String) As Boolean
    Public MustOverride Function setenv(ByVal name As String, ByVal value As String) As Boolean

    Public MustOverride Function setallenvs(ByVal envs As map(Of String, String)) As Boolean

    'output : should not use Receive.
    Public MustOverride Function output(ByVal out As String) As Boolean

    'specialkey : key depack and terminate.
    'convert some input specialkey to KeyEventArgs e.
    Protected MustOverride Function depackSpecialKey(ByVal input As String, ByRef e As KeyEventArgs) As Boolean
    'convert some input specialkey(KeyEventArgs e) to terminalInput.
    Protected MustOverride Function isTerminateKey(ByVal e As KeyEventArgs) As Boolean

    '''' interface redefined in procedure level.
    'iohandle related.
    Protected MustOverride Sub initialIOHandle()
    Protected MustOverride Sub finishoutput()

End Class
