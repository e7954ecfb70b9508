Imports System.net.Sockets
imports System.net
imports System.IO


''' <summary>
''' A Stream over UdpClient: each write sends one datagram to remoteEP, and each read takes one
''' datagram. It cannot seek, and its length and position report -1.
''' </summary>
public class udpstream
	inherits Stream
	
	protected friend client as udpClient = nothing
	protected friend remoteEP as iPEndPoint = nothing
	
	public sub new(byval localport as integer, byval remoteaddress as string, byval remoteport as integer)
		' Construction errors are skipped rather than thrown.
		on error resume next
		client = new udpClient(localport)
		_debug.assert(client isnot nothing, "failed to create new instance of client, localport = " & Convert.toString(localport))
		dim addr as iPEndPoint = nothing
		addr = new ipaddress("localhost", localport)
		client.Client.Bind(addr)
		' UdpClient.receive sets remoteEP to the sender ByRef, so later writes go to whoever sent
		' last.
		remoteEP = new ipaddress(remoteaddress, remoteport)
	end sub
	public overrides  readOnly property canRead as boolean
		get
			return true
		end get
	end property
	public overrides  readOnly property canSeek as boolean
		get
			return false
		end get
	end property
	public overrides  readOnly property canWrite as boolean
		get
			return true
		end get
	end property
	''' <summary>
	''' Empty because each write is sent at once.
	''' </summary>
	public overrides  sub flush()
	end sub
	public overrides  readOnly property length as long
		get
			return -1
		end get
	end property
	public overrides  property position as long
		get
			return -1
		end get
		set
			
		end set
	end property
	public overrides  function read(byval buffer() as byte, byval offset as integer, byval count as integer) as integer
		dim data() as byte = nothing
		data = client.receive(remoteEP)
		' Copies the smallest of count, the room left in buffer, and the datagram length. Example:
		' count 1024, room 4096, a 300-byte datagram gives 300. Bytes beyond the copied amount are
		' dropped.
		dim readSize as integer = base.min(base.min(count, buffer.length - offset), data.length)
		base.memcpy(buffer, offset, data, 0, readSize)
		return readSize
	end function
	public overrides  function seek(byval offset as long, byval origin as IO.seekOrigin) as long
		return -1
	end function
	public overrides  sub setLength(byval value as long)
	end sub
	public overrides  sub write(byval buffer() as byte, byval offset as integer, byval count as integer)
		' Copies the requested slice into an array of exact size, which is then sent from index 0.
		dim data(count - 1) as byte
		base.memcpy(data, 0, buffer, offset, count)
		client.send(data, count, remoteEP)
	end sub
	
end class
