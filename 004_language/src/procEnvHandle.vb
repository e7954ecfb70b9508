Imports System

Imports std

''' <summary>
''' handle the cd env and other shell env.
''' </summary>
''' <remarks></remarks>
Public Class procEnvHandle

    ''' <summary>
    ''' the special value (should not be changed) of the impl required special or self-define member.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class extraEnvName
        '<comment>its value should never be changed. because its a const.</comment>

        Public Const workingpath As String = "workingpath"
    End Class

    ''' <summary>
    ''' the default values(can be replace or override) of the impl required special member.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class extraEnvValue
        '<comment>its value may be override.</comment>

        Public Const workingpath As String = "c:\"
    End Class

    '<begin>support set env.
    Public Const setenvPrefix As String = "___@$#___PROCENVHANDLE_SETENV___#$@___"
    ''' <summary>
    ''' Cached prefix length used for matching each line.
    ''' </summary>
    Public ReadOnly setenvPrefixLen As Integer = strlen(setenvPrefix)
    '<end>.

    '<begin>focus.
    Protected Friend _lastInput As String = Nothing

    Protected Friend _mutex As Threading.Mutex

    Public Function mutex() As Threading.Mutex
        Return _mutex
    End Function

    '<begin>called by procContext.

    '<begin>static/shared member function.
    '<begin>support envs.
    Protected Friend Shared Function containsSysenv(ByVal name As String) As Boolean

        ' Scans every environment variable of the current process.
        Dim envs As Collections.IDictionary = Environment.GetEnvironmentVariables()
        Dim env As Collections.DictionaryEntry = Nothing
        For Each env In envs
            If (strsame(Convert.ToString(env.Key), name, False)) Then Return True
        Next

        Return False
    End Function

    Protected Friend Shared Function containsProcenv(ByVal proc As Process, ByVal name As String) As Boolean

        Return proc.StartInfo.EnvironmentVariables.ContainsKey(name)
    End Function

    Public Shared Sub setenvs(ByVal process As Process, ByVal envs As map(Of String, String), _
    Optional ByVal overwriteExisting As Boolean = False)

        assert(Not process Is Nothing, "process has not been set.")
        If Not envs Is Nothing Then

            Dim e As xtree(Of map(Of String, String).signedpair).iterator
            e = Nothing

            e = envs.begin
            While (e <> envs.[end])

                ' Without overwriting, a name already in StartInfo keeps its value. StartInfo
                ' starts as a copy of this process's environment.
                If (overwriteExisting OrElse Not containsProcenv(process, (+e).first)) Then

                    process.StartInfo.EnvironmentVariables((+e).first) = (+e).second
                End If

                e += 1
            End While

            ' The workingpath entry sets the working folder. The loop above also adds it as an
            ' ordinary variable.
            process.StartInfo.WorkingDirectory = envs.data(procEnvHandle.extraEnvName.workingpath)
        End If

    End Sub

    Public Shared Sub getenvs(ByVal process As Process, ByRef envs As map(Of String, String))

        assert(Not process Is Nothing, "process has not been set.")
        Dim cached_envs As Collections.Specialized.StringDictionary
        Dim env As Collections.DictionaryEntry

        If (envs Is Nothing) Then
            envs = New map(Of String, String)
        Else
            envs.clear()
        End If

        cached_envs = process.StartInfo.EnvironmentVariables
        env = Nothing
        For Each env In cached_envs
            envs.data(Convert.ToString(env.Key)) = Convert.ToString(env.Value)
        Next

        ' The working folder is reported back under the workingpath name, mirroring setenvs.
        envs.data(extraEnvName.workingpath) = process.StartInfo.WorkingDirectory
    End Sub

    '<end>.
    '<end>.

    Public Sub start()

        ' A fresh mutex per start. stop closes it.
        _mutex = New Threading.Mutex()
    End Sub

    Public Sub [stop]()

        If (Not _mutex Is Nothing) Then _mutex.Close()
    End Sub

    Public Sub envoutputReceive(ByVal s As String, Optional ByVal exited As Boolean = False)
        'special token/keyword used by the user in output handle or other place to set env.
        '#token/keyword require couple output token and other need token.

        '#only support in the current process, not the global env.

        assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")

        ' A partial line is kept until its line feed arrives. On exit a line feed is added so the
        ' last line is still examined. e.g. "ab" then "c\nd" examines "abc" and keeps "d".
        _lastInput &= s
        If (exited) Then _lastInput &= ControlChars.Lf

        Dim index As Integer
        index = _lastInput.IndexOf(ControlChars.Lf)

        While (index <> -1)
            Dim line As String
            line = strleft(_lastInput, index) : kickNewlineChar(line)

            ' Only lines starting with the prefix count. The rest must split, with quotes
            ' respected, into exactly two tokens, name and value; anything else is ignored.
            If (strsame(line, 0, setenvPrefix, 0, setenvPrefixLen, True)) Then

                Dim membervector As vector(Of String) = Nothing
                Dim env As pair(Of String, String) = Nothing
                Dim rest As String = strmid(line, setenvPrefixLen + 1, -1)

                kickNewlineChar(rest)
                strsepar(rest, " ", membervector, """", False, True)

                If (membervector.size = 2) Then
                    env = pair.make_pair(membervector(0), membervector(1))
                    RaiseEvent environmentChanged(env)
                End If
            End If

            _lastInput = strmid(_lastInput, index + 1, -1)
            If _lastInput Is Nothing Then
                index = -1
            Else
                index = _lastInput.IndexOf(ControlChars.Lf)
            End If
        End While

        _mutex.ReleaseMutex()
    End Sub

    Public Event environmentChanged(ByVal env As pair(Of String, String))
    Public Event environmentRequired(ByRef envs As map(Of String, String))

End Class
