Imports System.Windows.Forms
Imports System.Net

Public Class languageLibraryTest
    ''' <summary>
    ''' Starts an HttpListener on a free loopback port that answers every request with body as UTF-8
    ''' HTML, from a background task; once the caller stops the listener, GetContext throws, the
    ''' empty Catch swallows it and the loop ends as IsListening turns False.
    ''' </summary>
    Private Shared Function serve(ByVal body As String) As HttpListener
        Dim l As New HttpListener()
        l.Prefixes.Add("http://127.0.0.1:" + CStr(freePort()) + "/")
        l.Start()
        Threading.Tasks.Task.Run(Sub()
                                     While l.IsListening
                                         Try
                                             Dim c As HttpListenerContext = l.GetContext()
                                             Dim b() As Byte = System.Text.Encoding.UTF8.GetBytes(body)
                                             c.Response.ContentType = "text/html; charset=utf-8"
                                             c.Response.OutputStream.Write(b, 0, b.Length)
                                             c.Response.Close()
                                         Catch ex As Exception
                                         End Try
                                     End While
                                 End Sub)
        Return l
    End Function

    <Fact>
    Public Sub readAWebPageAndSaveItAsMht()
        Dim page As String = "<html><body>hello page</body></html>"
        Dim l As HttpListener = serve(page)
        Try
            Dim address As String = l.Prefixes.First().Substring("http://".Length)
            Dim content As String = Nothing
            Check.True(readHttpWeb(address, content, 2))
            Check.Equal(page, content)
            Dim url As String = l.Prefixes.First() + "p"
            ' url is passed ByRef and comes back as the address that answered; with no redirect it
            ' is unchanged.
            Check.True(readHttpWebWithResponseUrl(url, content, 2))
            Check.Equal(l.Prefixes.First() + "p", url)
            Dim mht As String = IO.Path.Combine(newFolder(), "p.mht")
            Check.True(saveWebToMHT(address, mht))
            Dim saved As String = IO.File.ReadAllText(mht)
            Check.Contains("multipart/related", saved)
            ' The base64 body may be wrapped across lines, so CRLFs are removed before looking for
            ' the encoded page.
            Check.Contains(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(page)), saved.Replace(vbCrLf, ""))
            Dim charset As String = Nothing
            ' The charset here comes only from a meta tag in the stream, with no HTTP header to
            ' read it from.
            Check.True(responseMetaCharSet(New IO.MemoryStream(System.Text.Encoding.ASCII.GetBytes("<meta charset=""gb2312"">")), charset))
            Check.Equal("gb2312", charset)
        Finally
            l.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub urlsSplitNormaliseAndParent()
        Dim protocol, user, password, server, port, position, unknown As String
        Dim paths As vector(Of String) = Nothing
        Dim args As vector(Of String) = Nothing
        ' A scheme with nothing after it still splits successfully.
        Check.True(urlUtils.urlUtils.splitUrl("http://", protocol, user, password, server, port, paths, args, position, unknown))
        Check.True(urlUtils.urlUtils.splitUrl("https://u:p@host.org:8080/a/b?x=1#top", protocol, user, password, server, port, paths, args, position, unknown))
        Check.Equal("https", protocol)
        Check.Equal("host.org", server)
        Check.Equal("8080", port)
        ' /a/b gives two path pieces; the query and fragment stay out of them.
        Check.Equal(2L, paths.size())
        ' user and position are cleared first, so the checks below show only what this call sets.
        user = Nothing
        position = Nothing
        Check.True(urlUtils.urlUtils.splitUrl("http://host?mail=a@b.c/x", protocol, user, password, server, port, paths, args, position, unknown))
        Check.Equal("host", server)
        ' The @ and / after ? belong to the argument, so user stays Nothing and server is just
        ' host.
        Check.Null(user)
        Check.Equal("mail=a@b.c/x", args(0))
        ' # before ? makes the rest, ?x included, the position, leaving no arguments.
        Check.True(urlUtils.urlUtils.splitUrl("http://host/a#f?x", protocol, user, password, server, port, paths, args, position, unknown))
        Check.Equal("a", paths.ToString("|"))
        Check.Equal(0L, args.size())
        Check.Equal("f?x", position)
        ' Normalising adds the http scheme, drops the default port 80 and resolves . and ..:
        ' /.well-known/./x/../y becomes /.well-known/y; ToLower leaves the host's case out of the
        ' check.
        Dim u As String = "Host.org:80/.well-known/./x/../y"
        Check.True(urlUtils.urlUtils.urlnormalize(u))
        Check.Equal("http://host.org/.well-known/y", u.ToLower())
        ' parentpath keeps the trailing slash; a root with no path gives itself with a slash
        ' added, and rootpath drops the whole path.
        Check.Equal("http://host.org/a/", urlUtils.urlUtils.parentpath("http://host.org/a/b"))
        Check.Equal("https://h.org/", urlUtils.urlUtils.parentpath("https://h.org"))
        Check.Equal("https://h.org/", urlUtils.urlUtils.rootpath("https://h.org/a/b"))
        ' ..hidden is a name that starts with two dots, not a parent step, so it is left alone.
        u = "http://h.org/a/..hidden/b"
        Check.True(urlUtils.urlUtils.urlnormalize(u))
        Check.Equal("http://h.org/a/..hidden/b", u)
        Dim pieces As vector(Of String) = Nothing
        ' Spaces split the line, but text inside the quote character stays one piece and loses its
        ' quotes.
        strsepar("cmd ""a b"" c", " ", pieces, """")
        Check.Equal("cmd|a b|c", pieces.ToString("|"))
    End Sub

    <Fact>
    Public Sub htmlTextWithoutTags()
        ' kickAll removes tags and also what is inside script and style, leaving only a and b.
        Dim html As String = "<p>a<script>var x;</script><style>p{}</style><b>b</b></p>"
        htmlUtils.htmlUtils.kickAll(html)
        Check.Equal("ab", html)
        ' The backslashes are literal characters in VB: \t becomes a tab and \\ a single
        ' backslash.
        Dim escaped As String = "a\tb\\c"
        Check.Equal("a" + vbTab + "b\c", htmlUtils.htmlUtils.unescape(escaped))
    End Sub

    ''' <summary>
    ''' Handle that reads and writes a Process through its redirected standard streams.
    ''' </summary>
    Private Class streamIOHandle
        Inherits procIOHandleBase
        ''' <summary>
        ''' The setter turns on redirection of all three streams and turns off the shell, so the
        ''' process must be handed over before it starts.
        ''' </summary>
        Public Overrides Property process() As Process
            Get
                Return _proc
            End Get
            Set(ByVal value As Process)
                value.StartInfo.UseShellExecute = False
                value.StartInfo.RedirectStandardInput = True
                value.StartInfo.RedirectStandardOutput = True
                value.StartInfo.RedirectStandardError = True
                _proc = value
            End Set
        End Property
        ''' <summary>
        ''' Read returns -1 at the end of the stream; Math.Max keeps ChrW from getting a negative
        ''' code, and the result is False at the end or on any exception.
        ''' </summary>
        Private Shared Function readChar(ByVal r As IO.StreamReader, ByRef c As Char) As Boolean
            Try
                Dim i As Integer = r.Read()
                c = ChrW(Math.Max(i, 0))
                Return i >= 0
            Catch ex As Exception
                Return False
            End Try
        End Function
        Protected Overrides Function readOutputChar(ByRef c As Char) As Boolean
            Return readChar(_proc.StandardOutput, c)
        End Function
        Protected Overrides Function readErrorChar(ByRef c As Char) As Boolean
            Return readChar(_proc.StandardError, c)
        End Function
        Protected Overrides Function readOutputToEnd(ByRef s As String) As Boolean
            s = _proc.StandardOutput.ReadToEnd()
            Return True
        End Function
        Protected Overrides Function readErrorToEnd(ByRef s As String) As Boolean
            s = _proc.StandardError.ReadToEnd()
            Return True
        End Function
        ''' <summary>
        ''' Each input goes out as one line and is flushed at once, so a script blocked on read
        ''' receives it.
        ''' </summary>
        Protected Overrides Sub writeInput(ByRef s As String)
            _proc.StandardInput.WriteLine(s)
            _proc.StandardInput.Flush()
        End Sub
        ''' <summary>
        ''' Nothing to close here; the streams stay with the Process.
        ''' </summary>
        Protected Overrides Sub closeOutput()
        End Sub
        Protected Overrides Sub closeError()
        End Sub
    End Class

    ''' <summary>
    ''' Context that runs commands through sh in its own folder with GREETING set, and gathers all
    ''' output text.
    ''' </summary>
    Private Class shContext
        Inherits procContextBase
        Public ReadOnly out As New System.Text.StringBuilder()
        Public finished As Boolean
        Public folder As String
        Public Overrides Function getallenvs(ByRef envs As map(Of String, String)) As Boolean
            ' With cmdprefix sh and workingpath set to folder, the input s.sh runs the script by
            ' its relative name; GREETING=hi is what the script prints as $GREETING.
            envs.data(defenvname.cmdprefix) = "sh"
            envs.data(defenvname.inheritenv) = "True"
            envs.data(defenvname.processPriority) = "normal"
            envs.data(procEnvHandle.extraEnvName.workingpath) = folder
            envs.data("GREETING") = "hi"
            Return True
        End Function
        ''' <summary>
        ''' getenv, setenv and setallenvs do nothing, so the environment comes only from getallenvs.
        ''' </summary>
        Public Overrides Function getenv(ByVal name As String, ByRef value As String) As Boolean
            Return False
        End Function
        Public Overrides Function setenv(ByVal name As String, ByVal value As String) As Boolean
            Return True
        End Function
        Public Overrides Function setallenvs(ByVal envs As map(Of String, String)) As Boolean
            Return True
        End Function
        Public Overrides Function output(ByVal s As String) As Boolean
            ' out is locked in case output is called from more than one thread.
            SyncLock out
                out.Append(s)
            End SyncLock
            Return True
        End Function
        Protected Overrides Function depackSpecialKey(ByVal input As String, ByRef e As KeyEventArgs) As Boolean
            Return specialKeysHandle.depackSpecialKey(input, e)
        End Function
        Protected Overrides Function isTerminateKey(ByVal e As KeyEventArgs) As Boolean
            Return specialKeysHandle.isTerminateKey(e)
        End Function
        Protected Overrides Sub initialIOHandle()
            _iohandle = New streamIOHandle()
        End Sub
        ''' <summary>
        ''' finished is the flag the test polls to know the output has ended.
        ''' </summary>
        Protected Overrides Sub finishoutput()
            finished = True
        End Sub
    End Class

    <Fact>
    Public Sub aChildProcessGetsItsEnvironmentInputAndOutput()
        Dim c As New shContext()
        c.folder = newFolder()
        Dim script As String = IO.Path.Combine(c.folder, "s.sh")
        ' The script reads one line and echoes it with GREETING, then writes ok to stdout and oops
        ' to stderr; the sleeps space the writes apart so their order in out is fixed.
        IO.File.WriteAllText(script, "read line" + vbLf + "echo ""out:$GREETING:$line-0123456789""" + vbLf + "sleep 1" + vbLf +
                             "echo ok" + vbLf + "echo oops 1>&2" + vbLf + "sleep 1" + vbLf)
        ' The first input starts the script, the second is the line its read receives.
        Check.True(c.handleInput("s.sh"))
        Check.True(c.handleInput("typed"))
        Check.True(eventually(Function() c.finished))
        ' Stderr text arrives in the same output, prefixed with "stderr, ".
        Check.Equal("out:hi:typed-0123456789" + vbLf + "ok" + vbLf + "stderr, oops" + vbLf, c.out.ToString())
        ' A bare procIOHandle on a one-second sleep: after the process exits the handle's process
        ' becomes Nothing, which the test waits for.
        Dim h As New procIOHandle()
        h.process = New Process()
        h.process.StartInfo.FileName = "/bin/sleep"
        h.process.StartInfo.Arguments = "1"
        h.process.Start()
        h.start()
        Check.True(eventually(Function() h.process Is Nothing))
        h.stop()
    End Sub

    ''' <summary>
    ''' Shared so the pool's lambda can add to it with Interlocked.
    ''' </summary>
    Private Shared worked As Integer

    <Fact>
    Public Sub threadPoolWorksStopsAndStartsAgain()
        worked = 0
        Dim pool As New threadpool(Sub(o) Threading.Interlocked.Add(worked, CInt(o)))
        ' Jobs inserted before start already run, so the pool works from construction; start(2)
        ' afterwards is accepted and the pool keeps working.
        pool.insertJob(1)
        pool.insertJob(2)
        Check.True(eventually(Function() worked = 3))
        pool.start(2)
        pool.insertJob(4)
        Check.True(eventually(Function() worked = 7))
        ' After stop, job 8 is not run within half a second, so worked stays 7.
        pool.stop()
        pool.insertJob(8)
        Threading.Thread.Sleep(500)
        Check.Equal(7, worked)
    End Sub

    <Fact>
    Public Sub filesBitsArgumentsCommandsAndIme()
        Dim folder As String = newFolder()
        IO.File.WriteAllText(IO.Path.Combine(folder, "one.txt"), "1")
        IO.File.WriteAllText(IO.Path.Combine(folder, "two.log"), "2")
        ' Only one.txt fits *.txt, so the random pick is fixed.
        Dim r As randomfile = randomfile.create(folder, "*.txt", False)
        Check.Equal("one.txt", IO.Path.GetFileName(r.get()))
        Check.Equal(0L, syncstream(New IO.MemoryStream(New Byte(9) {}), New IO.MemoryStream(New Byte(3) {})))

        Dim ms As New IO.MemoryStream()
        Dim w As New bitwriter()
        w.setstream(ms)
        ' Nine bits: eight fill the first byte and the ninth needs a second one, which close
        ' writes out, so the stream holds 2 bytes.
        Dim bits() As Boolean = {True, False, True, True, False, False, True, False, True}
        For Each b As Boolean In bits
            Check.True(w.write(b))
        Next
        Check.True(w.close())
        Check.Equal(2L, ms.Length)
        ms.Position = 0
        Dim rd As New bitreader()
        rd.setstream(ms)
        For Each b As Boolean In bits
            Dim bit As Boolean
            Check.True(rd.read(bit))
            Check.Equal(b, bit)
        Next

        Dim values As map(Of String, vector(Of String)) = Nothing
        ' Keys may start with - or /; getfirstvalue converts port's value 42 to an Integer.
        argmgr.parse({"-port", "42", "/name", "a", "b"}, values)
        Dim port As Integer
        Check.True(argmgr.getfirstvalue(values, "port", port))
        Check.Equal(42, port)
        Check.True(argmgr.contains(values, "name"))
        Check.False(argmgr.contains(values, "none"))

        Dim cfg As String = IO.Path.Combine(folder, "c.cfg")
        ' # marks a comment line; a line gives its first word as key and the rest as values, and
        ' the lines between !begin block and !end become whole values of block.
        IO.File.WriteAllText(cfg, "# comment" + vbLf + "paths a b" + vbLf + "!begin block" + vbLf + "x y" + vbLf + "!end" + vbLf)
        Dim c As New configuration()
        c.read(cfg)
        Check.True(c.contains("paths"))
        Check.Equal("a", c.first("paths"))
        Check.Equal("x y", c.first("block"))
        Check.False(c.contains("none"))

        Dim dict As String = IO.Path.Combine(folder, "d.txt")
        ' One character, a tab and its pronunciation per line; any2pron joins pronunciations
        ' without separators, and !, not in the dictionary, passes through.
        IO.File.WriteAllText(dict, "中" + vbTab + "zhong" + vbLf + "中国" + vbTab + "zhongguo" + vbLf + "国" + vbTab + "guo" + vbLf)
        Dim ime As New language.CJKShare.easyIME(dict)
        Check.Equal("zhongguo!guo", ime.any2pron("中国!国"))
    End Sub

    <Fact>
    Public Sub aFileStreamFlushedEverySecond()
        Dim file As String = IO.Path.Combine(newFolder(), "a.txt")
        ' Nothing calls Flush, so the three bytes must reach the file on their own;
        ' FileShare.ReadWrite on both sides lets the test open the file while the writer holds it.
        Dim s As New autoflushFileStream2(file, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite)
        s.Write(New Byte() {65, 66, 67}, 0, 3)
        Check.True(eventually(Function()
                                  Using r As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                                      Return r.Length = 3
                                  End Using
                              End Function))
        s.Close()
    End Sub

    <Fact>
    Public Sub startmainWithAHandler()
        startmain(Sub(ex) Return)
        ' A non-empty Guid shows that startmain added its flush call to timer3.
        Check.NotEqual(Guid.Empty, consoleApplication2.errorhandleflushTimer3Index)
        ' finishmain would also stop timer3, which the other tests in this process still use.
        Check.True(timer3.removecall(consoleApplication2.errorhandleflushTimer3Index))
        finishmainBase()
    End Sub

    ''' <summary>
    ''' Pane on a ConsoleText; every setter does nothing and returns False.
    ''' </summary>
    Private Class textPane
        Inherits outmgrBase(Of ConsoleText)
        Public Sub New(ByVal box As ConsoleText)
            MyBase.New(box, 50)
        End Sub
        Protected Overrides Function setforecolor(ByRef argb As Integer) As Boolean
            Return False
        End Function
        Protected Overrides Function setbackcolor(ByRef argb As Integer) As Boolean
            Return False
        End Function
        Protected Overrides Function setmaxlength(ByRef l As Integer) As Boolean
            Return False
        End Function
        Protected Overrides Function setfontfamily(ByRef s As String) As Boolean
            Return False
        End Function
        Protected Overrides Function setfontsize(ByRef l As Single) As Boolean
            Return False
        End Function
    End Class

    <Fact>
    Public Sub anOutputPaneShowsLinesFromAnotherThread()
        Dim f As New Form()
        f.Size = New Drawing.Size(400, 200)
        Dim box As New ConsoleText()
        box.Dock = DockStyle.Fill
        f.Controls.Add(box)
        ' A lone CR goes back to the start of the current line and the following text overwrites
        ' it: XY over abcde gives XYcde; after a CRLF only the last line is overwritten.
        box.Text = "abcde" + vbCr + "XY"
        Check.Equal("XYcde", box.Text)
        box.Text = "first" + vbCrLf + "abcdefghij" + vbCr + "XY"
        Check.Equal("first" + vbCrLf + "XYcdefghij", box.Text)
        f.Show()
        Dim pane As New textPane(box)
        Check.True(pane.start())
        ' The lines come from another thread; the loop below pumps window messages with DoEvents
        ' until the second line shows up or 10 seconds pass.
        Dim t As New Threading.Thread(Sub()
                                          pane.output("line one" + vbLf)
                                          pane.output("line two" + vbLf)
                                      End Sub)
        t.Start()
        t.Join()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While Not box.Text.Contains("line two") AndAlso sw.ElapsedMilliseconds < 10000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Check.Contains("line one", box.Text)
        Check.Contains("line two", box.Text)
        screenshot()
        pane.stop()
        f.Close()
    End Sub
End Class
