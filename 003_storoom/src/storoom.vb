' Runs a storage room process that serves storage requests through a roomserver backed by a slice
' manager. stornode implements storageInterface by forwarding each operation to a remote node at
' host and port through storclient. It lends out tcpTalk connections from a growing pool guarded
' by a mutex and a parallel vector of free flags. The storoom module loads a config file, picks a
' fixpoint or broadcast slice manager from its seektype setting, starts a roomserver and then
' checks health once a second until a console signal or a failure ends the process. A config
' change stops and restarts both services with the restart flag set, so the monitor does not check
' health while they are rebuilt.
Imports std
Imports storoomc

Public Class stornode
  Implements storageInterface
  Implements IComparable
  ''' <summary>
  ''' 60000. It is passed as holdTime on every remote call.
  ''' </summary>
  Public holdTime As Long = talkTime.room2node.holdtime
  ''' <summary>
  ''' 4800000. It is passed as liveTime on every remote call.
  ''' </summary>
  Public liveTime As Long = talkTime.room2node.livetime
  ''' <summary>
  ''' Caps how many connections the pool may create; once that many exist and all are busy, nexttalk
  ''' fails.
  ''' </summary>
  Public maxTalkCount As Integer = configNaming.storoom.defaultValue.machineTalkCount
  Public host As String = Nothing
  Public port As Integer = 0
  Protected closeSignal As Boolean = False
  ''' <summary>
  ''' talks and talkfree are kept the same length: talkfree(i) is True when talks(i) is idle. Both
  ''' only grow, and only inside nexttalk while the mutex is held.
  ''' </summary>
  Protected talks As std.vector(Of tcpTalk) = Nothing
  Protected talkfree As std.vector(Of Boolean) = Nothing
  Protected mutex As System.Threading.Mutex = Nothing
  ''' <summary>
  ''' Runs only in debug mode. It checks that the talk handed out is the object at talks(index) and
  ''' that no other slot holds the same object, so two callers never share one connection.
  ''' </summary>
  Protected Sub talkunique(ByRef talk As tcpTalk, ByRef index As Integer)
    If _debug.isdebugmode() Then
      For i As Integer = 0 To talks.size() - 1
        If Not index = i Then
          _debug.assert(Not Object.ReferenceEquals(talk, talks.at(i)), "talk is referenceEquals to talks(" & Convert.ToString(i) & ").")
        End If
      Next
      _debug.assert(Object.ReferenceEquals(talk, talks.at(index)), "talk is not referenceEquals to talks(" & Convert.ToString(index) & ").")
    End If
  End Sub
  ''' <summary>
  ''' Lends a connection by scanning for the first free slot and marking it busy. If none is free,
  ''' it appends a new busy tcpTalk whose index is the old size i. For example, with maxTalkCount 3
  ''' and two busy talks, i ends at 2, and 2 &lt; 3 creates slot 2. A fourth caller while all three
  ''' are busy ends with i = 3, which is not below 3, so it gets False and a critical error. After
  ''' close it always returns False.
  ''' </summary>
  Protected Function nexttalk(ByRef talk As tcpTalk, ByRef index As Integer) As Boolean
    _debug.assert(Not talks Is Nothing AndAlso Not talkfree Is Nothing, "talks or talkfree is nothing before require nexttalk()")
    If Not closeSignal Then
      Dim i As Integer = 0

      ' The mutex is taken inside the assert call, and every return path below releases it first.
      _debug.assert(mutex.WaitOne(), "cannot lock mutex when seek nexttalk")
      While i < talks.size()
        If talkfree.at(i) Then
          _debug.assert(Not talks.at(i) Is Nothing, "talks(" & Convert.ToString(i) & ") is nothing.")
          ' The slot is marked busy before the mutex is released, so no other thread can claim it
          ' in between.
          talkfree.at(i) = False
          mutex.ReleaseMutex()
          index = i
          talk = talks.at(i)
          talkunique(talk, index)
          Return True
        End If
        i += 1
      End While
      If i < maxTalkCount Then
        talks.push_back(New tcpTalk())
        ' A new slot starts busy because it goes to this caller at once.
        talkfree.push_back(False)
        _debug.assert(talks.size() = talkfree.size(), "talks.size <> talkfree.size when seek nexttalk.")
        mutex.ReleaseMutex()
        index = i
        talk = talks.at(i)
        talkunique(talk, index)
        Return True
      End If
      mutex.ReleaseMutex()
      _errorHandle.raiseError("cannot get a valid tcpTalk, over maxTalkCount limited.", errorHandle.errorType.litCritical)
      Return False
    End If
    _errorHandle.raiseError("caught closeSignal, refuse all the talk requests.", errorHandle.errorType.litWarning)
    Return False
  End Function
  ''' <summary>
  ''' Hands the slot back by setting its flag without taking the mutex. index must come from a
  ''' nexttalk call that has not yet been finished.
  ''' </summary>
  Protected Sub finishtalk(ByRef talk As tcpTalk, ByRef index As Integer)
    _debug.assert(talkfree.at(index) = False, "talkfree(" & Convert.ToString(index) & ") is false before finishtalk.")
    talkfree.at(index) = True
  End Sub
  ''' <summary>
  ''' Setting closeSignal makes nexttalk refuse new requests. Then, for each slot in turn, it waits
  ''' in one-second sleeps until the current user finishes, resets that connection and drops it from
  ''' the pool.
  ''' </summary>
  Public Function close() As Boolean Implements storageInterface.close
    closeSignal = True
    For i = 0 To talks.size - 1
      While talkfree.at(i) = False
        sleep(1000)
      End While
      talks.at(i).reset()
      talks.at(i) = Nothing
    Next
    Return True
  End Function
  Public Function delete(ByVal key As String) As Boolean Implements storageInterface.delete
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      ' True only when storclient returns success. Every remote call below follows this rule and
      ' always gives its connection back before returning.
      Dim ret As Boolean = (storclient.storclient.delete(talk, host, port, key, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Public Function empty() As Boolean Implements storageInterface.empty
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.empty(talk, host, port, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Public Function full() As Boolean Implements storageInterface.full
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.full(talk, host, port, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Public Function health() As Boolean Implements storageInterface.health
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.health(talk, host, port, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Public Function list(ByRef keys As std.vector(Of String)) As Boolean Implements storageInterface.list
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.list(talk, host, port, keys, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Public Function modify(ByVal key As String, ByVal buff As bytes) As Boolean Implements storageInterface.modify
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.modify(talk, host, port, key, buff, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  ''' <summary>
  ''' Nothing to open, because the pool is built in the constructor and connections are created on
  ''' demand.
  ''' </summary>
  Public Function open() As Boolean Implements storageInterface.open
    Return True
  End Function
  Public Function read(ByVal key As String, ByRef buff As bytes) As Boolean Implements storageInterface.read
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.read(talk, host, port, key, buff, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Public Function retire() As Boolean Implements storageInterface.retire
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.retire(talk, host, port, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Public Function seek(ByVal key As String) As Boolean Implements storageInterface.seek
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.seek(talk, host, port, key, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Public Function write(ByVal key As String, ByVal buff As bytes) As Boolean Implements storageInterface.write
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.write(talk, host, port, key, buff, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  ''' <summary>
  ''' Both counts are filled by storclient through the ByRef arguments and are meaningful only when
  ''' this returns True.
  ''' </summary>
  Public Function status(ByRef allSlicesCount As ULong, ByRef unhealthSlicesCount As ULong) As Boolean Implements storageInterface.status
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.status(talk, host, port, allSlicesCount, unhealthSlicesCount, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Public Function capacity(ByRef cap As ULong) As Boolean Implements storageInterface.capacity
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.capacity(talk, host, port, cap, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Public Function valuesize(ByRef size As ULong) As Boolean Implements storageInterface.valuesize
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.valuesize(talk, host, port, size, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Public Function sizeof(ByVal key As String, ByRef size As ULong) As Boolean Implements storageInterface.sizeof
    Dim talk As tcpTalk = Nothing
    Dim index As Integer = 0
    If nexttalk(talk, index) Then
      Dim ret As Boolean = (storclient.storclient.sizeof(talk, host, port, key, size, holdTime, liveTime) = returnValue.success)
      finishtalk(talk, index)
      Return ret
    End If
    Return False
  End Function
  Protected Sub initial()
    talks = New std.vector(Of tcpTalk)
    talkfree = New std.vector(Of Boolean)
    mutex = New System.Threading.Mutex
  End Sub
  ''' <summary>
  ''' host is taken through _clone.copy, and the pool starts empty with a fresh mutex.
  ''' </summary>
  Public Sub New(ByRef inputhost As String, ByVal inputport As Integer)
    _clone.copy(host, inputhost)
    port = inputport
    initial()
  End Sub
  Private Sub New()
    initial()
  End Sub
  ''' <summary>
  ''' Orders nodes by host using strcmp, then by port. For example, equal hosts with ports 9000 and
  ''' 8000 give 1000, so the first node sorts after the second. obj must be a stornode.
  ''' </summary>
  Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
    Dim n As stornode = obj
    Dim ret As Integer = strcmp(host, n.host)
    If ret = 0 Then
      Return port - n.port
    End If
    Return ret
  End Function
End Class

Public Module storoom
  Public Const defaultConfigfile As String = "storoom.ini"
  ''' <summary>
  ''' Replaced in main by the first command-line argument when one is given.
  ''' </summary>
  Friend configfile As String = defaultConfigfile
  Friend WithEvents config As configMonitor = Nothing
  Friend slicemgr As storageInterface = Nothing
  Friend server As roomserver = Nothing
  ''' <summary>
  ''' True only while config_ConfigChanged stops and restarts the services. It makes startService
  ''' skip reopening the config and keeps monitor from checking health.
  ''' </summary>
  Friend restart As Boolean = False
  ''' <summary>
  ''' When seektype equals fixpoint, any running broadcast manager is closed and replaced by a
  ''' nodes_fixpoint; any other value does the reverse. A manager already of the chosen type is kept
  ''' and started again, not recreated.
  ''' </summary>
  Sub startService()
    ' The config is made and opened once; on a restart the monitor has already re-read it.
    If config Is Nothing OrElse restart Then
      If config Is Nothing Then config = New configMonitor
      If Not restart AndAlso Not config.open(configfile) Then
        _errorHandle.raiseError("failed to open configfile " & configfile & ", start shutdown")
        ' shutdown ends the process through forceQuit, so the service start below is never
        ' reached.
        shutdown()
      Else
        Dim seektype As String = Nothing
        seektype = config.parameter(configNaming.storoom.name, configNaming.storoom.seektype, configNaming.storoom.defaultValue.seektype)
        If strsame(seektype, configNaming.storoom.seektypeDefinition.seektype.fixpoint) Then
          If TypeOf slicemgr Is nodes_broadcast Then
            If Not DirectCast(slicemgr, nodes_broadcast).close() Then
              _errorHandle.raiseError("cannot close slicemgr{nodes_broadcast}.", errorHandle.errorType.litWarning)
            End If
            slicemgr = Nothing
          End If
          If slicemgr Is Nothing Then
            slicemgr = New nodes_fixpoint
          End If
          DirectCast(slicemgr, nodes_fixpoint).start()
        Else
          If TypeOf slicemgr Is nodes_fixpoint Then
            If Not DirectCast(slicemgr, nodes_fixpoint).close() Then
              _errorHandle.raiseError("cannot close slicemgr{nodes_fixpoint}.", errorHandle.errorType.litWarning)
            End If
            slicemgr = Nothing
          End If
          If slicemgr Is Nothing Then
            slicemgr = New nodes_broadcast
          End If
          DirectCast(slicemgr, nodes_broadcast).start()
        End If

        ' A new server on every start takes the slicemgr of this start.
        server = New roomserver
        server.start()
      End If
    End If
  End Sub
  ''' <summary>
  ''' Stops the server before the slice manager it uses. The null checks let this run even before
  ''' the first start.
  ''' </summary>
  Sub shutdownService()
    If Not server Is Nothing Then
      server.stop()
    End If
    If Not slicemgr Is Nothing Then
      slicemgr.close()
    End If
  End Sub
  ''' <summary>
  ''' Stops the destructor, then the services, then finalizes logging before forcing the process to
  ''' quit with code 0.
  ''' </summary>
  Sub shutdown()
    destructor.stop()
    shutdownService()
    errorHandle.errorHandle.finalize()
    forceQuit(0)
  End Sub
  ''' <summary>
  ''' Blocks until the process should end, then runs shutdown and releases the console handler.
  ''' </summary>
  Sub monitor()
    registerConsoleExtHandle()
    While True
      ' restart short-circuits the health calls during a config reload, while server and slicemgr
      ' are being stopped and rebuilt.
      While Not consoleExtSignal() AndAlso (restart OrElse (slicemgr.health() AndAlso server.health()))
        sleep(1000)
      End While
      If consoleExtSignal() Then
        _errorHandle.raiseError("terminating signal caught, start shutdown.", errorHandle.errorType.litInfo)
        Exit While
      End If
      If Not slicemgr.health() Then
        _errorHandle.raiseError("slices engender an error, start shutdown.")
        Exit While
      End If
      If Not server.health() Then
        _errorHandle.raiseError("server engender an error, start shutdown.")
        Exit While
      End If
      ' Reached when the failure seen in the loop does not show up again in the checks above, so
      ' monitoring simply resumes.
      _errorHandle.raiseError("temporary slicemgr or server error, return to monitor.")
    End While
    shutdown()
    consoleExtHandleFinish()
  End Sub
  Public unhandledExceptionHandle As New Global.unhandledException.UnhandledExceptionDelegate(AddressOf unhandledException)
  ''' <summary>
  ''' Any unhandled exception shuts the whole process down instead of leaving services half running.
  ''' </summary>
  Public Sub unhandledException(ByVal ex As System.Exception)
    shutdown()
  End Sub
  ''' <summary>
  ''' Logging is set up first so that later errors are recorded. Then the config path is taken from
  ''' the arguments, the exception handler is registered, the destructor and services are started,
  ''' and monitor blocks until exit.
  ''' </summary>
  Public Sub main(ByVal args As String())
    errorHandle.errorHandle.initial(_errorHandle.defaultLogFilename(), errorHandle.errorHandle.fileNameSuffix)
    If args.Length > 0 Then
      configfile = args(0)
      _errorHandle.raiseError("use argument0 " & configfile & " as config file, instead of default config file", errorHandle.errorType.litInfo)
    End If
    Global.unhandledException.registerUnhandledException(unhandledExceptionHandle)
    destructor.start()
    startService()
    monitor()
  End Sub

  ''' <summary>
  ''' Raising restart around the stop and start keeps monitor sleeping and stops startService from
  ''' reopening the config file.
  ''' </summary>
  Private Sub config_ConfigChanged() Handles config.ConfigChanged
    restart = True
    shutdownService()
    startService()
    restart = False
  End Sub

  ''' <summary>
  ''' Shuts down only when configDeletedOperation returns True for the current config path.
  ''' </summary>
  Private Sub config_ConfigfileDeleted() Handles config.ConfigfileDeleted
    If configDeletedOperation(configfile) Then
      shutdown()
    End If
  End Sub
End Module
