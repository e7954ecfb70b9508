imports system.IO
imports system.Text
imports system.Threading
imports convertor


''' <summary>
''' Gives line-based text I/O over UDP by wrapping a udpstream in a UTF-8 reader and an
''' auto-flushing writer.
''' </summary>
public mustinherit class udpHandle
	protected friend stream as udpstream = nothing
	public reader as streamReader = nothing
	public  writer as streamWriter = nothing
	
	''' <summary>
	''' Subclasses supply these endpoint values for the parameterless constructor.
	''' </summary>
	protected friend mustoverride function localport() as integer
	protected friend mustoverride function remoteport() as integer
	protected friend mustoverride function remoteaddress() as string
	
	protected sub initial(byval localport as integer, byval remoteaddress as string, byval remoteport as integer)
		' Construction errors are skipped rather than thrown; the asserts report a missing stream,
		' reader or writer.
		on error resume next
		stream = new udpstream(localport, remoteaddress, remoteport)
		_debug.assert(stream isnot nothing, "failed to create new instance of stream")
		' False turns off byte-order-mark detection, so input is always read as UTF-8.
		reader = new StreamReader(stream, encoding.utf8, false)
		writer = new StreamWriter(stream)
		' With autoflush, each written line reaches udpstream.write at once, and that call sends
		' it as a datagram.
		writer.autoflush = true
		_debug.assert(reader isnot nothing andAlso writer isnot nothing, "failed to create new instance of reader or writer")
	end sub
	public sub new()
		initial(localport, remoteaddress, remoteport)
	end sub
	public sub new(byval localport as integer, byval remoteaddress as string, byval remoteport as integer)
		initial(localport, remoteaddress, remoteport)
	end sub
	
end class

public class udpHandleUnittest
	inherits udpHandle
	
	protected shared handle as udpHandleUnittest = nothing
	''' <summary>
	''' These overrides return -1 or nothing; the unittest uses only the three-argument constructor.
	''' </summary>
	protected friend overrides  function localport() as integer
		return -1
	end function
	protected friend overrides  function remoteaddress() as string
		return nothing
	end function
	protected friend overrides  function remoteport() as integer
		return -1
	end function
	public sub new(byval localport as integer, byref remoteaddress as string, byval remoteport as integer)
		mybase.new(localport, remoteaddress, remoteport)
	end sub
	''' <summary>
	''' Runs on its own thread and prints every line received, with no end condition.
	''' </summary>
	protected shared  sub read()
		dim s as string = nothing
		s = handle.reader.readLine()
		while true
			Console.writeLine(s)
			s = handle.reader.readLine()
		end while
	end sub
	''' <summary>
	''' Reads the endpoints, starts the reader thread, then sends each console line until input ends
	''' and readLine returns nothing.
	''' </summary>
	public shared sub unittest()
		dim localport, destport as integer
		do
			Console.writeLine("input source / local port")
		loop until toint32(Console.readLine(), localport, 10)
		
		
		dim destaddr as string
		Console.writeLine("input destination address")
		destaddr = Console.readLine()
		
		do
			Console.writeLine("input destination port")
		loop until toint32(Console.readLine(), destport, 10)
		handle = new udpHandleUnittest(localport, destaddr, destport)
		dim readthread as thread = nothing
		readthread = new thread(addressOf read)
		readthread.start()
		
		
		dim s as string = nothing
		s = Console.readLine()
		while s isnot nothing
			handle.writer.writeline(s)
			s = Console.readLine()
		end while
	end sub
end class
