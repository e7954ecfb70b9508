Imports System.IO
Imports client = storoomc.storclient.storclient
Imports System.Net.Sockets

''' <summary>
''' Starts the node and room programs as the README does, each in a folder of its own on a free
''' port of 127.0.0.1, and stops them with SIGTERM.
''' </summary>
Public Module programs
    Public Const host As String = "127.0.0.1"

    Private ReadOnly handedOut As New HashSet(Of Integer)()

    ''' <summary>
    ''' A port nothing listens on, never the same one twice in a run.
    ''' </summary>
    Public Function freePort() As Integer
        SyncLock handedOut
            Do
                Dim l As New TcpListener(System.Net.IPAddress.Loopback, 0)
                l.Start()
                Dim p As Integer = CType(l.LocalEndpoint, System.Net.IPEndPoint).Port
                l.Stop()
                If handedOut.Add(p) Then
                    Return p
                End If
            Loop
        End SyncLock
    End Function

    Public Function newFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "storoom-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Public Function nodeIni(ByVal port As Integer) As String
        Return "[stornode]" + vbLf + "port=" + CStr(port) + vbLf + "datapath=.\data" + vbLf + "talkHoldtime=5000" + vbLf
    End Function

    Public Function roomIni(ByVal port As Integer, ByVal seektype As String, ByVal ParamArray nodePorts() As Integer) As String
        Dim names As New List(Of String)()
        Dim s As String = "[storoom]" + vbLf + "port=" + CStr(port) + vbLf + "seektype=" + seektype + vbLf +
            "talkHoldtime=3000" + vbLf + "distributeOperationHoldtime=8000" + vbLf
        For Each p As Integer In nodePorts
            names.Add("n" + CStr(p))
            s += "machineaddress_n" + CStr(p) + "=" + host + vbLf + "machineport_n" + CStr(p) + "=" + CStr(p) + vbLf
        Next
        Return s + "machinelist=" + String.Join(",", names) + vbLf
    End Function

    ''' <summary>
    ''' Runs name.exe (stornode or storoom) in folder with name.ini holding ini; its console goes
    ''' to folder/out.txt.
    ''' </summary>
    Public Function start(ByVal name As String, ByVal folder As String, ByVal ini As String) As Process
        If ini IsNot Nothing Then
            File.WriteAllText(Path.Combine(folder, name + ".ini"), ini)
        End If
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name + ".exe")
        Dim psi As New ProcessStartInfo("sh", "-c ""exec mono '" + exe + "' > out.txt 2>&1""")
        psi.WorkingDirectory = folder
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psi)
    End Function

    Public Function listening(ByVal port As Integer, Optional ByVal timeoutMs As Integer = 30000) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < timeoutMs
            Try
                Using c As New TcpClient()
                    c.Connect(host, port)
                    Return True
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(200)
            End Try
        End While
        Return False
    End Function

    Public Function startNode(ByVal port As Integer, Optional ByVal folder As String = Nothing) As Process
        If folder Is Nothing Then
            folder = newFolder()
        End If
        Dim p As Process = start("stornode", folder, nodeIni(port))
        Check.True(listening(port), "node did not listen on " + CStr(port))
        Return p
    End Function

    Public Function startRoom(ByVal ini As String, ByVal port As Integer, Optional ByVal folder As String = Nothing) As Process
        If folder Is Nothing Then
            folder = newFolder()
        End If
        Dim p As Process = start("storoom", folder, ini)
        Check.True(listening(port), "room did not listen on " + CStr(port))
        ' The room counts each node unhealthy until its cleaner has checked it, and writes to none of
        ' them until then.
        Dim all, unhealthy As ULong
        Check.True(eventually(Function() client.status(host, port, all, unhealthy) = returnValue.success AndAlso unhealthy = 0UL),
                   "room on " + CStr(port) + " did not find its nodes healthy")
        Return p
    End Function

    ''' <summary>
    ''' SIGTERM (or the signal given), then the exit code; a program still running after 30 seconds
    ''' is killed.
    ''' </summary>
    Public Function terminate(ByVal p As Process, Optional ByVal signal As Mono.Unix.Native.Signum = Mono.Unix.Native.Signum.SIGTERM) As Integer
        If Not p.HasExited Then
            Mono.Unix.Native.Syscall.kill(p.Id, signal)
            If Not p.WaitForExit(30000) Then
                p.Kill()
                p.WaitForExit()
            End If
        End If
        Return p.ExitCode
    End Function

    Public Function logText(ByVal folder As String) As String
        Return IO.File.ReadAllText(IO.Directory.GetFiles(IO.Path.Combine(folder, "log"))(0))
    End Function

    Public Function eventually(ByVal f As Func(Of Boolean)) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < 60000
            If f() Then
                Return True
            End If
            Threading.Thread.Sleep(500)
        End While
        Return False
    End Function

    ''' <summary>
    ''' With STOROOM_SCREENSHOT set, saves the display as that PNG file (ImageMagick's import), for a
    ''' person to look at what a form shows.
    ''' </summary>
    Public Sub screenshot()
        Dim shot As String = Environment.GetEnvironmentVariable("STOROOM_SCREENSHOT")
        If Not String.IsNullOrEmpty(shot) Then
            Process.Start("import", "-window root " + shot).WaitForExit(30000)
        End If
    End Sub

    Public Function text(ByVal s As String) As bytes
        Return New bytes(encoding.encoding.utf8.GetBytes(s))
    End Function

    Public Function text(ByVal b As bytes) As String
        Return encoding.encoding.utf8.GetString(b.data, 0, CInt(b.size))
    End Function
End Module
