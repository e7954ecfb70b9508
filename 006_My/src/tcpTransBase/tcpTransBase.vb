imports system.Threading
imports system.Net.Sockets
imports system.Net
imports system.IO

namespace tcpTransBase
''' <summary>
''' Frames each TCP message as a size prefix followed by that many bytes of exported nettransData.
''' Send and receive share this framing.
''' </summary>
public module tcpTransBase
	public  const  defaultSleepTime as integer = 100
	''' <summary>
	''' The prefix length is the byte size of a long; the payload length is written in it.
	''' </summary>
	public readOnly dataSizePrefixLength as integer = base.sizeof(of long)()
	public sub closeTcpClient(byval client  as TcpClient)
		if client isnot nothing then
			' A connected socket is shut down both ways and closed first; every non-null client is
			' then closed.
			if client.client.connected then
				client.client.shutdown(socketShutdown.both)
				client.client.close()
			end if
			client.close
		end if
	end sub
	public function clientClosed(byval client as tcpClient) as boolean
		' A missing client, a missing socket or a disconnected client all count as closed.
		return client is nothing orElse client.client is nothing orElse not(client.connected)
	end function
	''' <summary>
	''' Returns false for a null client or data, and logs and returns false when the client is not
	''' connected. Otherwise it writes the prefix, then the payload.
	''' </summary>
	public function send(byval tcpClient as TcpClient, byval data as nettransData, byval holdTime as long) as boolean
		dim ret as boolean = true
		if tcpClient is nothing orElse data is nothing then
			return false
		elseif tcpClient.client.connected then
			
			_debug.assert(data isnot nothing, "send data is nothing")
			dim writer as NetworkStream = nothing
			' Both writes get this same start time and the same holdTime.
			dim nowticks as long = _time.ticksToMilliseconds(Now.Ticks)
			dim size as long
			
			dim sizeData as bytes = nothing
			dim toSend() as byte = nothing
			
			
			writer = tcpClient.getStream()
			writer.readTimeout = holdTime
			writer.writeTimeout = holdTime
			
			' Export fills toSend and size; the size is then turned into the prefix bytes.
			data.export(toSend, size)
			if convertor.convertor.tobytes(size, sizeData) then
				if streamhandle.writestream(writer, ctype(sizeData, memblock(of byte)).data, 0, dataSizePrefixLength, -1, nowticks, holdTime, defaultSleepTime) then
					if streamhandle.writestream(writer, toSend, 0, cint(size), -1, nowticks, holdTime, defaultSleepTime) then
						ret = true
					else
						_errorHandle.raiseError _
							(errorHandle.displayMode.logOnly, "failed to send data to " & netutils.remoteEndPoint(tcpClient), errorHandle.errorType.noncriticalError)
						ret = false
					end if
				else
					_errorHandle.raiseError _
						(errorHandle.displayMode.logOnly, "failed to send head information, skip send to " & netutils.remoteEndPoint(tcpClient), errorHandle.errorType.noncriticalError)
					ret = false
				end if
			else
				_errorHandle.raiseError _
					("cannot convert size to bytes, size " & convert.tostring(size), errorHandle.errorType.noncriticalError)
				ret = false
			end if
		else
			_errorHandle.raiseError _
				(errorHandle.displayMode.logOnly, "client is not connected to " & netutils.remoteEndPoint(tcpClient), errorHandle.errorType.noncriticalError)
			ret = false
		end if
		return ret
	end function
	''' <summary>
	''' Reads one framed message into data. With needClearData false, existing content is not
	''' cleared before the import.
	''' </summary>
	public function receive _
		(byval tcpClient as tcpClient, byref data as nettransData, byval holdTime as long, optional byval needOvertimeOrNotConnectedInfo as boolean = true _
		, optional byval needClearData as boolean = true) as boolean
		
		dim ret as boolean = true
		if tcpClient is nothing then
			return false
		elseif tcpClient.client.connected then
			dim reader as networkStream = nothing
			dim nowticks as long = _time.ticksToMilliseconds(now.ticks)
			dim size as long
			dim sizeData() as byte = nothing
			reader = tcpClient.getStream()
			reader.readTimeout = holdTime
			reader.writeTimeout = holdTime
			' Data is ByRef: when Nothing, a new instance is created and handed back to the
			' caller.
			if data is nothing then
				data = new nettransData()
			elseif needClearData then
				data.clear()
			end if
			
			' Polls every 100 ms until bytes are available or holdTime since nowticks passes.
			while (reader isnot nothing andAlso not(reader.dataAvailable)) and _time.ticksToMilliseconds(now.ticks) - nowticks < holdTime
				sleep(defaultSleepTime)
			end while
			if _time.ticksToMilliseconds(now.ticks) - nowticks < holdTime then
				if streamhandle2.readstream(reader, sizeData, -1, dataSizePrefixLength, -1, nowticks, holdTime, defaultSleepTime) = dataSizePrefixLength then
					' A prefix that will not convert, is negative, or is above Integer.MaxValue
					' (for example 3000000000) is logged, and no payload is read.
					if not(convertor.convertor.toint64(sizeData, size)) orElse size < 0 orElse size > Integer.MaxValue then
						_errorHandle.raiseError _
							(errorHandle.displayMode.logOnly, "cannot get head information, skip receive from " & tcpClient.client.remoteEndPoint.toString(), errorHandle.errorType.noncriticalError)
						ret = false
					else
						' SizeData is reused as the payload buffer. The read must return exactly
						' size bytes, or the message is reported as failed.
						if streamhandle2.readstream(reader, sizeData, -1, size, -1, nowticks, holdTime, defaultSleepTime) = size then
							data.import(sizeData, 0, size)
							ret = true
						else
							_errorHandle.raiseError _
								(errorHandle.displayMode.logOnly, "failed to receive data from " & netutils.remoteEndPoint(tcpClient), errorHandle.errorType.noncriticalError)
							ret = false
						end if
					end if
				else
					_errorHandle.raiseError _
						(errorHandle.displayMode.logOnly, "failed to receive head information, skip receive from " & netutils.remoteEndPoint(tcpClient), errorHandle.errorType.noncriticalError)
					ret = false
				end if
			else
				' The timeout is logged only when the caller asks; tcpTalk.talk passes true.
				if needOvertimeOrNotConnectedInfo then
					_errorHandle.raiseError _
						(errorHandle.displayMode.logOnly, "receiving timeout, skip receive from " & netutils.remoteEndPoint(tcpClient), errorHandle.errorType.noncriticalError)
				end if
				ret = false
			end if
		else
			if needOvertimeOrNotConnectedInfo then
				_errorHandle.raiseError _
					(errorHandle.displayMode.logOnly, "client is not connected to " & netutils.remoteEndPoint(tcpClient), errorHandle.errorType.noncriticalError)
			end if
			ret = false
		end if
		return ret
	end function
	
end module
end namespace
