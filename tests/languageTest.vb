''' <summary>
''' Exercises the lower-level helpers on their own. It covers the ini parser, including typed
''' lookups, defaults and machine- or tag-prefixed keys and sections. It also covers the file
''' monitor built on the parser, the size-bounded cache, a four-job distributed operation and the
''' shared periodic timer. Each file goes into a fresh folder from newFolder. Background effects are
''' awaited by polling through eventually. The counters that event handlers and timer callbacks bump
''' are fields, so the polling lambdas can read them.
''' </summary>
Public Class languageTest
    <Fact>
    Public Sub iniSectionsTypedParametersAndEnvironmentTags()
        Dim file As String = IO.Path.Combine(newFolder(), "t.ini")
        ' The text has a leading ; remark and a ; comment after a value. It also has three timeout
        ' lines: one tagged with a machine name that does not exist, one tagged with this
        ' machine's name, and one untagged.
        IO.File.WriteAllText(file, "; remark" + vbLf + "[main]" + vbLf + "port=8080" + vbLf + "ratio=0.5 ; tail" + vbLf +
                             "nosuchmachine$timeout=9" + vbLf + hardware.machinename() + "$timeout=5" + vbLf + "timeout=7" + vbLf +
                             "[other]" + vbLf + "name=x" + vbLf + "machineaddress_a=127.0.0.1 ; the first node" + vbLf +
                             "[nosuchmachine$extra]" + vbLf + "k=1" + vbLf + "[tagged]" + vbLf + "blue$color=b" + vbLf)
        Dim c As New configParser()
        Check.True(c.open(file))
        ' parameter(Of T) converts the stored text to T and returns the third argument only when
        ' nothing is found; here 8080 wins over the default 1.
        Check.Equal(8080, c.parameter(Of Integer)("main", "port", 1))
        ' Getting 0.5 shows the ; tail was dropped before the text was converted to Double.
        Check.Equal(0.5, c.parameter(Of Double)("main", "ratio", 0))
        ' The result is 5, not the untagged 7 that comes after it nor the 9. So the key tagged
        ' with this machine's name wins, and the tag for another machine is ignored.
        Check.Equal(5, c.parameter(Of Integer)("main", "timeout", 0))
        Check.Equal(3, c.parameter(Of Integer)("main", "missing", 3))
        ' An unknown section falls back to the default just as an unknown key does.
        Check.Equal("dflt", c.parameter("nosection", "name", "dflt"))
        Dim name As String = Nothing
        Check.True(c.getparameter("other", "name", name))
        Check.Equal("x", name)
        Check.Equal("127.0.0.1", c.parameter("other", "machineaddress_a", ""))
        ' A missing key makes getparameter return False, yet the ByRef output is still set to the
        ' supplied default.
        Check.False(c.getparameter("other", "none", name, "d"))
        Check.Equal("d", name)
        ' A section header tagged with another machine's name is not reachable under its bare
        ' name.
        Check.False(c.getparameter("extra", "k", name))
        Dim registered As New configParser()
        ' The tag is registered before open; after that, blue$color answers to the plain key
        ' color.
        registered.registerEnvironment("blue")
        Check.True(registered.open(file))
        Check.Equal("b", registered.parameter("tagged", "color", ""))
        ' A missing file makes open return False rather than throw.
        Check.False(c.open(file + ".missing"))
    End Sub

    ''' <summary>
    ''' Bumped by the monitor's event handlers and read only through eventually.
    ''' </summary>
    Private changed As Integer
    Private deleted As Integer

    <Fact>
    Public Sub configMonitorReportsARewriteAndADelete()
        Dim file As String = IO.Path.Combine(newFolder(), "m.ini")
        IO.File.WriteAllText(file, "[s]" + vbLf + "k=1" + vbLf)
        Dim m As New configMonitor()
        AddHandler m.ConfigChanged, Sub() changed += 1
        AddHandler m.ConfigfileDeleted, Sub() deleted += 1
        ' The handlers are attached before open, so events raised once the file is watched reach
        ' the counters.
        Check.True(m.open(file))
        ' Rewriting the file raises ConfigChanged, and the monitor's lookups then return the new
        ' value 2.
        IO.File.WriteAllText(file, "[s]" + vbLf + "k=2" + vbLf)
        Check.True(eventually(Function() changed > 0))
        Check.Equal(2, m.parameter("s", "k", 0))
        ' Deleting the watched file raises ConfigfileDeleted.
        IO.File.Delete(file)
        Check.True(eventually(Function() deleted > 0))
        m.close()
    End Sub

    <Fact>
    Public Sub cacheManagerAddGetEraseAndEviction()
        ' With room for two entries, adding a third pushes out the one added earliest.
        Dim c As New cacheManager(Of String, Integer)(2L, True)
        Dim v As Integer
        c.add("a", 1)
        Check.True(c.get("a", v))
        Check.Equal(1, v)
        Check.False(c.get("none", v))
        Check.True(c.erase("a"))
        Check.False(c.have("a"))
        c.add("first", 1)
        ' The sleeps give first, second and third distinct ages, so the eviction picks first.
        Threading.Thread.Sleep(20)
        c.add("second", 2)
        Threading.Thread.Sleep(20)
        c.add("third", 3)
        Check.Equal(2L, c.size())
        Check.False(c.have("first"))
        Check.True(c.have("second"))
        Dim retiring As New cacheManager(Of String, Integer)(4L, 1000L, False)
        retiring.add("r", 1)
        Threading.Thread.Sleep(20)
        ' After 20 ms, get no longer finds r in this cache, unlike the immediate get on the first
        ' one.
        Check.False(retiring.get("r", v))
    End Sub

    ''' <summary>
    ''' A distributeOperation with four jobs, as set by infocount. Each job sleeps for the given ms
    ''' and then adds one to the shared result.
    ''' </summary>
    Private Class sleepers
        Inherits distributeOperation
        Protected Class sleeper
            Inherits distrInfo(Of Integer, Integer)
            Private ms As Integer
            ''' <summary>
            ''' Every job receives the same argument, which is the sleep length passed to run.
            ''' </summary>
            Public Overrides Function initialInfo(ByVal index As Integer, ByVal arg As Integer) As Boolean
                ms = arg
                Return True
            End Function
            Public Overrides Function operationImpl() As Boolean
                Threading.Thread.Sleep(ms)
                Return True
            End Function
            ''' <summary>
            ''' rtn is the finished counter passed ByRef through distrOperation, so a complete run
            ''' of four jobs leaves it at 4.
            ''' </summary>
            Public Overrides Function finishOperation(ByRef rtn As Integer) As Boolean
                rtn += 1
                Return True
            End Function
        End Class
        Protected Overrides Function infocount() As Integer
            Return 4
        End Function
        Public Function run(ByVal ms As Integer, ByVal holdtime As Long, ByRef finished As Integer) As Boolean
            ' holdtime bounds the whole operation; the result tells whether every job finished
            ' within it.
            Return distrOperation(Of sleeper, Integer, Integer)(ms, finished, holdtime)
        End Function
    End Class

    <Fact>
    Public Sub distributeOperationRunsItsJobsWithinItsHoldTime()
        Dim finished As Integer = 0
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' With a 5000 ms hold time, all four 200 ms jobs finish and each one counts.
        Check.True(New sleepers().run(200, 5000, finished))
        Check.Equal(4, finished)
        Check.True(sw.ElapsedMilliseconds < 2000)
        finished = 0
        sw.Restart()
        ' With 5000 ms jobs and a 300 ms hold time, the run gives up with False well under 2 s,
        ' and no finish step has added to the counter.
        Check.False(New sleepers().run(5000, 300, finished))
        Check.Equal(0, finished)
        Check.True(sw.ElapsedMilliseconds < 2000)
    End Sub

    Private ticks As Integer

    <Fact>
    Public Sub timer3CallsBackPeriodically()
        ' addcall schedules the callback every 50 ms and returns the id used to remove it.
        Dim id As Guid = timer3.addcall(Sub() Threading.Interlocked.Increment(ticks), 50UL)
        Check.True(eventually(Function() ticks >= 3))
        Check.True(timer3.removecall(id))
        Dim after As Integer = ticks
        Threading.Thread.Sleep(300)
        ' One extra tick is allowed for a callback already under way when removecall returned.
        Check.True(ticks <= after + 1)
        ' Removing the same id a second time fails.
        Check.False(timer3.removecall(id))
    End Sub
End Class
