Imports System.Net.Sockets
Imports System.Net
Imports convertor

''' <summary>
''' Relays TCP messages. A tcpServer2 receives each message, a tcpTalk per source forwards it to
''' destaddress:destport, and the destination's reply is returned to the source.
''' </summary>
Public Class tcpTalkGate
	
	public destaddress as string = nothing
	public destport as string = nothing
	''' <summary>
	''' Declared WithEvents so that server_receive handles its receive event.
	''' </summary>
	protected withEvents server as tcpServer2 = nothing
	public property destination as ipaddress
		get
			return new ipaddress(destaddress, destport)
		end get
		set (byval value as ipaddress)
			destaddress = value.address
			destport = value.port
		end set
	end property
	''' <summary>
	''' This member and those below forward to the server made in the constructor; the asserts
	''' report a missing server.
	''' </summary>
	public property maxConnCount as integer
		get
			_debug.assert(server isnot nothing, "server is nothing before get maxConnCount")
			return server.maxConnCount
		end get
		set (byval value as integer)
			_debug.assert(server isnot nothing, "server is nothing before set maxConnCount")
			server.maxConnCount = value
		end set
	end property
	public function connCount() as integer
		_debug.assert(server isnot nothing, "server is nothing before get connCount")
		return server.connCount()
	end function
	public function tcpListener() as tcpListener2
		_debug.assert(server isnot nothing, "server is nothing before get tcpListener")
		return server.tcpListener()
	end function
	public property port() as integer
		get
			_debug.assert(server isnot nothing, "server is nothing before get port")
			return server.port()
		end get
		set (byval value as integer)
			_debug.assert(server isnot nothing, "server is nothing before set port")
			server.port = value
		end set
	end property
	public sub reset()
		server.reset()
	end sub
	public sub [stop]()
		server.stop()
	end sub
	overloads public function start() as boolean
		return server.start()
	end function
	overloads public function start(byval newport as integer) as boolean
		return server.start(newport)
	end function
	''' <summary>
	''' Holds one tcpTalk per source, keyed by the source's remote endpoint. It is shared by the
	''' server's handling threads.
	''' </summary>
	protected  contextSet as std.map(of ipaddress, tcpTalk) = nothing
	public sub new()
		server = new tcpServer2()
		contextSet = new std.map(of ipaddress, tcpTalk)()
	end sub
	private sub server_receive(byval handle as tcpServer2.talkHandle) handles server.receive
		dim addr as ipaddress = handle.remoteIPEndPoint()
		dim i as std.xtree(of std.map(of ipaddress, tcpTalk).signedPair).iterator = nothing
		' a source whose talk has not started a relay for longer than its livetime has gone, or would
		' reconnect anyway: its talk is closed and dropped, so the map keeps only the sources in use.
		' the sources' threads share the map, so it is scanned and changed under its lock, and a talk
		' taken for a relay is marked as started there, before another source's scan can see it.
		synclock contextSet
			' Idle keys are collected first and erased after the scan, so the iterator walking the
			' map is not disturbed.
			dim idle as new std.vector(of ipaddress)()
			i = contextSet.begin()
			while i <> contextSet.end()
				' Example: with the default livetime of 300000 ms, a talk last started 400000 ms
				' ago is reset and dropped.
				if _time.ticksToMilliseconds(now.ticks) - (+i).second.startTime() > (+i).second.livetime then
					call (+i).second.resetConnection()
					idle.push_back((+i).first)
				end if
				i += 1
			end while
			for j as int64 = 0 to idle.size() - 1
				contextSet.erase(idle(j))
			next
			i = contextSet.find(addr)
			if i = contextSet.end() then
				' A new source gets a fresh tcpTalk with the default hold and live times.
				i = contextSet.insert(addr, new tcpTalk())
			end if
			with +i
				.second._startTime = _time.ticksToMilliseconds(now.ticks)
			end with
		end synclock
		' The relay runs outside the lock, so a slow destination does not hold up other sources'
		' scans.
		with +i
			.second.host = destaddress
			.second.port = destport
			' The sendData setter clones the received message into the talk's own buffer.
			.second.sendData = handle.receiveData
			' The reply goes back to the source only if talk got one from the destination.
			if not(.second.talk(true)) then
				_errorHandle.raiseError("cannot send data to destination, address " & destaddress & ", port " & convert.toString(destport), errorHandle.errorType.err)
			elseIf not(handle.[return](.second.receiveData)) then
				_errorHandle.raiseError("cannot return reply to source, address " & addr.address & ", port" & convert.toString(addr.port), errorHandle.errorType.err)
			end if
		end with
	end sub
	
	''' <summary>
	''' Asks again until each port parses as a base-10 integer, then starts the gate.
	''' </summary>
	public shared sub unittest()
		dim gate as tcpTalkGate = nothing
		gate = new tcpTalkGate()
		
		do
			Console.writeLine("input source / local port")
		loop until toint32(Console.readLine(), gate.port, 10)
		
		Console.writeLine("input destination address")
		gate.destaddress = Console.readLine()
		
		do
			Console.writeLine("input destination port")
		loop until toint32(Console.readLine(), gate.destport, 10)
		
		if not(gate.start()) then
			_errorHandle.raiseError("cannot start tcpTalkGate", errorHandle.errorType.noncriticalError)
		end if
	end sub
end class
