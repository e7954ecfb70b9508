Option Explicit
Option Strict

Imports System.Threading
Imports System.Net
Imports System.Net.Sockets

'<summary>
'cross platform, tcp: char stream, multi-thread, server
'</summary>
Public Class tcpServer
#Region "protectedmember"
    Protected Friend _tcpListener As tcpListener2
    ''' <summary>
    ''' Incremented by listen for each accepted client and decremented by talkHandle.reset. stop
    ''' waits for it to reach zero.
    ''' </summary>
    Protected Friend _connCount As Int32
    Protected Friend _port As Int32
    ''' <summary>
    ''' Set by stop. The listen loop and every connection loop exit when they see it.
    ''' </summary>
    Protected Friend _extsignal As Boolean

    Public Event receiveEx(ByVal handle As talkHandle, ByVal firstConnect As Boolean)
    Public Event receive(ByVal handle As talkHandle)
    Public Class talkHandle
        Public receiveData As nettransData
        Protected Friend _caller As tcpServer2
        Protected Friend _client As TcpClient

        '<summary>
        '    measured in milliseconds.<br/>
        '    record when sending out the reply in producer's server thread.
        '</summary>
        Protected Friend _startTime As Int64
        '<summary>
        '    measured in milliseconds.<br/>
        '    record updated time reading from socket,
        '    clocking the connection life started from accepting the connection from blank data.
        '</summary>
        Protected Friend _blanktime As Int64
        Protected Friend _first As Boolean

        Public Function remoteAddress() As String
            Return System.Net.IPAddress.Parse(remoteIPEndPoint.Address.ToString).ToString
        End Function

        Public Function remotePort() As Int32
            Return remoteIPEndPoint.Port
        End Function

        Public Function remoteIPEndPoint() As IPEndPoint
            Return DirectCast(_client.Client.RemoteEndPoint, IPEndPoint)
        End Function

        '<summary>
        '   call client.receive() if any available, otherwise, return false.
        '</summary>
        Protected Friend Function receiveAvailable(Optional ByVal needOvertimeInfo As Boolean = True) As Boolean
            ' Returns False when the client is closed or has no bytes available, so the polling
            ' loop never blocks on a read.
            If tcpTransBase.clientClosed(_client) Then
                Return False
            End If

            'if there is buffer to read, read into receiveData
            'else return false
            If _client.Client.Available <= 0 OrElse
                Not tcpTransBase.receive(_client, receiveData, _caller.holdtime, needOvertimeInfo, True) Then
                Return False
            End If

            Return True
        End Function

        ''<returns>return true on succeed<br/>
        ''          return false on failed.</returns>
        Public Function [return](ByVal data As nettransData) As Boolean
            If tcpTransBase.send(_client, data, _caller.holdtime) Then
                Return True
            Else
                Return False
            End If
        End Function

        '<summary>
        ''client is a property with set-get accessor.
        ''</summary>
        Public Property client() As TcpClient
            Get
                Return _client
            End Get
            Set(ByVal value As TcpClient)
                ' The previous client is closed first. The new value is kept only when it is not
                ' already closed.
                tcpTransBase.closeTcpClient(_client)
                If Not tcpTransBase.clientClosed(value) Then
                    _client = value
                    _client.NoDelay = True
                End If
            End Set
        End Property

        Public ReadOnly Property caller() As tcpServer2
            Get
                Return _caller
            End Get
        End Property

        '<summary>
        ''Reset the instance by closing client connection and freeing the client instance.
        ''The resetted object could be deleted or reuses as a new instance.
        ''</summary>
        Public Overridable Sub reset()
            ' Errors are ignored so that a failure while closing the client cannot skip the count
            ' decrement and the buffer clear.
            On Error Resume Next

            'End user connection
            tcpTransBase.closeTcpClient(_client)

            If _caller IsNot Nothing Then
                ' Pairs with the Interlocked.Increment in listen.
                Interlocked.Decrement(_caller._connCount)
            End If

            'close unfinished data input
            receiveData.clear()
        End Sub

        Public Overridable Sub initial()
            receiveData = New nettransData
            _first = True
        End Sub

        Public Sub New()
            initial()
        End Sub

        '<param name="newClient">treated as an client of tcpClient class</param>
        Public Sub New(ByVal newClient As TcpClient)
            initial()
            client = newClient
        End Sub
    End Class

    Protected Friend Function handlecall(ByVal obj As Object) As Boolean
        Dim handle As talkHandle = Nothing
        'may raise exception when object conversion
        handle = convertor.cast(Of talkHandle)(obj, False)
        _debug.assert(handle IsNot Nothing,
                      "should not call handlecall with an invalid talkHandle object.")

        'if there is buffer to read, read into receiveData
        'else return false
        If handle.receiveAvailable(False) Then
            ' Refreshed on every received message, which restarts the idle clock.
            handle._blanktime = _time.ticksToMilliseconds(Now.Ticks)
            ' receiveEx is raised before receive for every message, with firstConnect True only
            ' for the first message on this connection.
            RaiseEvent receiveEx(handle, handle._first)
            RaiseEvent receive(handle)
            handle._first = False
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub starthandleImpl(ByVal obj As Object)
        Dim handle As talkHandle = Nothing
        'may raise exception when object conversion
        handle = convertor.cast(Of talkHandle)(obj, True)

        ' Each connection loops until stop is signalled, the client closes, or it stays idle past
        ' livetime.
        Do While Not _extsignal AndAlso
                  Not tcpTransBase.clientClosed(handle.client)

            If Not handlecall(handle) Then
                'do not busy handle here
                sleep(defaultWaitTime)
                'client connection should reset if no data flow
                'connection blast or intentional close should all release connection for efficiency
                If _time.ticksToMilliseconds(Now.Ticks) - handle._blanktime > liveTime Then
                    Exit Do
                End If
            Else
                'do not sleep if there IS data flow
            End If
        Loop

        'remove the check that avoided exception when closeWebServer() is called
        'bug proved: when start/stop web server multiple times/variant
        handle.reset()
    End Sub

    Protected Friend Overridable Sub starthandle(ByVal handle As talkHandle)
        ' Each connection gets its own thread.
        startThread(AddressOf starthandleImpl, handle)
    End Sub

    ''' <summary>
    ''' Subclasses override this to supply their own talkHandle type.
    ''' </summary>
    Protected Friend Overridable Function generatehandleInstance() As talkHandle
        Return New talkHandle
    End Function

    Protected Friend Sub createHandle(ByVal _tcpClient As Object)
        Dim _client As TcpClient = Nothing
        Dim handle As talkHandle = Nothing

        'may raise exception when object conversion
        _client = DirectCast(_tcpClient, TcpClient)

        handle = generatehandleInstance()
        handle.client = _client
        ' holdtime is in milliseconds: the default 30000 gives 30-second socket timeouts. CInt
        ' limits it to the Int32 range. A client that closed right after the accept is refused by
        ' the setter; its handle still starts, ends at once and gives its count back.
        If handle.client IsNot Nothing Then
            handle.client.ReceiveTimeout = CInt(holdtime)
            handle.client.SendTimeout = CInt(holdtime)
            handle.client.NoDelay = True
        End If
        ' CType throws unless this server is a tcpServer2.
        handle._caller = CType(Me, tcpServer2)
        handle._blanktime = _time.ticksToMilliseconds(Now.Ticks)
        starthandle(handle)
    End Sub

    '<summary>
    ''listen to tcpListener
    ''</summary>
    '<remarks>tests show that interlocked.increment may double count in some cases</remarks>
    Protected Sub listen()
        _debug.assert(Not _extsignal, "should remove call before set extsignal.")
        _debug.assert(_tcpListener IsNot Nothing AndAlso
                      _tcpListener.Active,
                      "should not call listen when tcplistener is not available.")

        'wraped in if block purely for optimization
        '.net version3.5: tcpListener.pending() is empedded with readAcceptSocketOptimization() 
        '  which access registry at Each call
        If _tcpListener.Pending Then
            ' Clients are accepted only while fewer than maxConnCount are open. The rest wait in
            ' the listener's queue until a connection resets.
            Do While _tcpListener.Pending AndAlso
                      _connCount < maxConnCount
                createHandle(_tcpListener.AcceptTcpClient())
                'handle connCount may be substancially better than to simply record pending()<byte>
                'because it can track the number of connections handled currently.
                Interlocked.Increment(_connCount)
            Loop
        End If
    End Sub

    Public Overridable Sub startListen()
        ' Runs on the calling thread until stop is signalled or the listener goes inactive.
        Do While Not _extsignal AndAlso
                  _tcpListener.Active

            'without call to Sleep method, the server thread can't catch mainthread's request to Stop.
            listen()
            ' Sleeps once per cycle, and a second time when nothing is pending: about 16 ms per
            ' idle cycle with the default wait.
            sleep(defaultWaitTime)

            If Not _tcpListener.Pending Then
                sleep(defaultWaitTime)
            End If
        Loop

        'must be the only statement after dowhile loop.
        _tcpListener.Stop()
    End Sub

    '<summary>
    ''return true on active state and false otherwise.
    ''return true on have no effect.
    ''return false on tcpListener fail.
    ''</summary>
    Public Overloads Function start() As Boolean
        ' Errors while setting socket options are ignored, and the function carries on.
        On Error Resume Next

        If _tcpListener IsNot Nothing Then
            _tcpListener.Server.SendTimeout = CInt(holdtime)
            _tcpListener.Server.ReceiveTimeout = CInt(holdtime)

            _tcpListener.Server.NoDelay = True
            _tcpListener.Start()
            If _tcpListener.Active Then
                'unless begin first instance in a new thread, the first instance blocks the caller until startup finished.
                'that's far from what we like.
                ' An error that ends the listen loop before a stop is a failure.
                Err.Clear()
                startListen()
                If Err.Number <> 0 AndAlso Not _extsignal Then
                    Return False
                End If
            Else
                Return False
            End If

            Return True
        Else
            Return False
        End If
    End Function

    Public Overloads Function start(ByVal newPort As Int32) As Boolean
        ' Assigning port replaces the listener, stopping a running server first.
        port = newPort
        Return start()
    End Function

#End Region

#Region "publicmember"
    Public Const defaultMaxConnCount As Int32 = 1024
    Public Const defaultWaitTime As Int64 = 8
    Public Const defaultHoldTime As Int64 = 30000
    Public Const defaultLiveTime As Int64 = 300000

    Public livetime As Int64
    Public holdtime As Int64
    Public maxConnCount As Int32

    '<summary>
    ''if the computer doesn't have tcplistener active state is always returns false.
    ''</summary>
    Public Function active() As Boolean
        Return _tcpListener IsNot Nothing AndAlso
               _tcpListener.Active
    End Function

    Public Overridable Function health() As Boolean
        Return active()
    End Function

    Public Overridable Sub [stop]()
        On Error Resume Next

        ' Set before anything else so the listen loop and the connection loops start exiting while
        ' the listener is torn down.
        _extsignal = True

        If _tcpListener IsNot Nothing Then
            _tcpListener.Server.Shutdown(SocketShutdown.Both)
            _tcpListener.Server.Close()
            _tcpListener.Stop()
            _tcpListener = Nothing
        End If

        ' stop returns only after every connection thread has run reset.
        Do While _connCount > 0
            sleep(tcpServer.defaultWaitTime)
        Loop
    End Sub

    Public Sub initial()
        ' Restores defaults and clears _extsignal, so a stopped server can be started again.
        maxConnCount = defaultMaxConnCount
        holdtime = defaultHoldTime
        livetime = defaultLiveTime
        _extsignal = False
    End Sub

    Public Sub reset()
        ' stop runs before the defaults are restored, so it still sees the old signal state and
        ' connection count.
        [stop]()
        initial()
    End Sub

    Public Function extSignal() As Boolean
        Return _extsignal
    End Function

    Public Sub New()
        initial()
    End Sub

    Public Function connCount() As Int32
        Return _connCount
    End Function

    '<summary>
    ''If the computer doesn't have tcplistener, this method could return nothing.
    ''</summary>
    Public Function tcpListener() As tcpListener2
        Return _tcpListener
    End Function

    '<summary>
    ''setter: dispose _tcpListener if it has been existed. and create a new _tcpListener.
    ''if the computer doesn't have tcplistener, this method could throw exception.
    ' if the port already by listen, we may check by NetStat -a
    ''</summary>
    Public Property port() As Int32
        Get
            Return _port
        End Get
        Set(ByVal value As Int32)
            If _tcpListener IsNot Nothing Then
                ' Changing the port on an existing listener stops the server and waits for its
                ' connections to close.
                reset()
            End If

            _port = value

            ' The new listener binds to every interface and does not listen until start is called.
            _tcpListener = New tcpListener2(System.Net.IPAddress.Any, _port)
        End Set
    End Property

    '<summary>
    ''If the computer doesn't have tcplistener, this method could throw exception.
    ''</summary>
    Public ReadOnly Property address() As String
        Get
            If _tcpListener IsNot Nothing Then
                ' Always returns the text of IPAddress.Any, not a specific local address.
                Return System.Net.IPAddress.Any.ToString
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

End Class
