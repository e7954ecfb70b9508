imports system.IO
imports system.Net.IPAddress
imports system.Net
imports system.Net.Sockets
imports system.Convert
imports tcpTransBase


''' <summary>
''' A TCP client that sends one framed nettransData to host:port and can wait for the reply. The
''' connection is kept and reused between calls, and all times are in milliseconds.
''' </summary>
public class tcpTalk
	public const  defaultHoldTime as long = 30000 'ms
	public const  defaultWaitTime as long = 8 'ms
	''' <summary>
	''' Five minutes: a connection idle longer than this is replaced before the next send.
	''' </summary>
	public const  defaultLiveTime as long = 5 * 60 * 1000 'ms
	protected friend  _host as string
	protected friend  _port as integer
	protected friend  _data as nettransData
	protected friend  _tcpClient as tcpClient
	protected friend  _startTime as long
	protected friend  _receive as nettransData
	public  livetime as long
	public  holdtime as long
	
	protected friend  _localaddress as string
	protected friend  _localport as integer
	
	''' <summary>
	''' Time in ms of the last successful send or reply. ResetConnection sets it to 0, which makes
	''' the idle test in send true, so a reconnect follows.
	''' </summary>
	protected friend  _blanktime as long
	public function blanktime() as long
		return _blanktime
	end function
	public function localIPEndpoint() as iPEndPoint
		' If the client or its socket is unavailable, the error is skipped and Nothing is
		' returned.
		on error resume next
		return _tcpClient.client.localEndPoint
	end function
	public function localaddress() as string
		return _localaddress
	end function
	public function localport() as integer
		return _localport
	end function
	public function tcpClient() as tcpClient
		return _tcpClient
	end function
	
	public property host() as string
		get
			return _host
		end get
		set (byval value as string)
			' Changing the endpoint drops the current connection, so the next send connects to the
			' new one.
			if _host <> value then
				_host = value
				resetConnection()
			end if
		end set
	end property
	public property port() as integer
		get
			return _port
		end get
		set (byval value as integer)
			if _port <> value then
				_port = value
				resetConnection()
			end if
		end set
	end property
	public function remoteIPEndpoint() as iPEndPoint
		on error resume next
		return _tcpClient.client.remoteEndPoint
	end function
	public property sendData() as nettransData
		get
			return _data
		end get
		set
			' Passes value to _data.clone rather than replacing the reference; assigning the same
			' instance does nothing.
			if not(object.ReferenceEquals(value, _data)) then
				_data.clone(value)
			end if
		end set
	end property
	public function startTime() as long
		return _startTime
	end function
	public function receiveData() as nettransData
		return _receive
	end function
	overloads public function send(of valueT as iConvertible) _
		(byval host as string, byval port as integer, byval value as valueT) as boolean
		
		' Reuses the buffer after clearing it, so value is sent alone.
		if _data is nothing then
			_data = new nettransData
		else
			_data.clear()
		end if
		_data.insert(value)
		return send(host, port, _data)
	end function
	
	overloads public function send(byval host as string, byval port as integer, byval data as nettransData) as boolean
		me.host = host
		me.port = port
		' Unlike the sendData setter, this keeps the caller's object as _data.
		_data = data
		return send()
	end function
	overloads public function send(optional byval needOvertimeInfo as boolean = true) as boolean
		
		' Errors such as a refused connect do not throw here; the retry loop and the connected
		' check decide the result.
		on error resume next
		
		_startTime = _time.ticksToMilliseconds (now.ticks)
		
		' Reconnects when there is no client, the socket is down, or the connection has been idle
		' too long. Example: with livetime 300000 and the last success 301000 ms ago, a new
		' connection is made.
		if _tcpClient is nothing orElse not(_tcpClient.client.connected) _
			orElse _time.ticksToMilliseconds (now.ticks) - _blanktime > livetime then
			resetConnection()
			_tcpClient.connect (_host, _port)
		end if
		_tcpClient.sendTimeout = holdtime
		_tcpClient.receiveTimeout = holdtime
		' Retries connect every 8 ms until it connects or holdtime, counted from _startTime, runs
		' out.
		while not(_tcpClient.client.connected) andAlso _time.ticksToMilliseconds (now.ticks) - _startTime < holdtime
			sleep(defaultWaitTime)
			_tcpClient.connect (_host, _port)
		end while
		_localaddress = System.Net.IPAddress.Parse(ctype(_tcpClient.client.localEndPoint, iPEndPoint).address.toString()).toString()
		_localport = ctype(_tcpClient.client.localEndPoint, iPEndPoint).port
		if _tcpClient.client.connected _
			andAlso tcpTransBase.tcpTransBase.send(_tcpClient, _data, holdtime - (_time.ticksToMilliseconds (now.ticks) - _startTime)) then
			_blanktime = _time.ticksToMilliseconds (now.ticks)
			return true
		else
			if needOvertimeInfo then
				_errorHandle.raiseError _
					("cannot send with client, over holdtime. host " & _host & ", port " & convert.toString(_port), errorHandle.errorType.err)
			end if
			' A failed send drops the connection so the next call starts fresh.
			resetConnection()
			return false
		end if
	end function
	public function talk(optional byval needOvertimeInfo as boolean = true) as boolean
		dim ret as boolean = false
		' The shift doubles the budget: 30000 becomes 60000 ms, counted from the _startTime set in
		' send. It covers the send, the wait and the reply.
		dim holdtime as long = me.holdtime << 1
		if send(true) then
			_receive.clear()
			' Waits until at least one reply byte has arrived or the doubled budget is spent.
			while _time.ticksToMilliseconds (now.ticks) - _startTime < (holdtime) andAlso not(_tcpClient.client.available > 0)
				sleep(defaultWaitTime)
			end while
			if _time.ticksToMilliseconds (now.ticks) - _startTime < holdtime _
				andAlso receive(_tcpClient, _receive, holdtime - (_time.ticksToMilliseconds (now.ticks) - _startTime), true, true) then
				_blanktime = _time.ticksToMilliseconds (now.ticks)
				ret = true
			else
				if needOvertimeInfo then
					_errorHandle.raiseError _
						("cannot talk with client, over holdtime. host " & _host & ", port " & convert.toString(_port), errorHandle.errorType.err)
				end if
				resetConnection()
				ret = false
			end if
		else
			resetConnection()
			ret = false
		end if
		return ret
	end function
	public sub resetConnection()
		on error resume next
		closeTcpClient(_tcpClient)
		' Replaces the client with a fresh, unconnected one that send connects. NoDelay sends
		' small requests without Nagle buffering.
		_tcpClient = new tcpClient
		_tcpClient.noDelay = true
		_blanktime = 0
	end sub
	public sub reset()
		_host = nothing
		' Nothing assigned to an Integer makes the port 0.
		_port = nothing
		holdtime = defaultHoldTime
		livetime = defaultLiveTime
		if _data isnot nothing then
			_data.clear
		else
			_data = new nettransData
		end if
		resetConnection()
		_startTime = 0
		if _receive isnot nothing then
			_receive.clear
		else
			_receive = new nettransData
		end if
	end sub
	
	public sub new()
		reset()
	end sub
	
end class
