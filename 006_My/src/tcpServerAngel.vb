imports system.Threading

''' <summary>
''' Runs the base server's start on a thread of its own; health also needs that thread to still be
''' alive.
''' </summary>
public class tcpServerAngel
	inherits tcpServer
	public sub new()
		thread = nothing
	end sub
	public overrides  function health() as boolean
		' Before any start the thread is nothing, so health is false.
		return mybase.health() andAlso thread isnot nothing andAlso thread.isAlive()
	end function
	private thread as thread
	''' <summary>
	''' This is the thread body. The thread lives as long as the base start call runs. If that call
	''' fails, an error is raised and the server is stopped, so the thread ends.
	''' </summary>
	public sub serverAngel()
		if not(mybase.start()) then
			_errorHandle.raiseError("cannot start tcpServer, shutdown ...",errorHandle.errorType.err)
			me.stop()
		end if
	end sub
	public overloads function start(byval port as integer) as boolean
		' The port must be set before the no-argument start launches the thread that calls the
		' base start.
		me.port = port
		return start()
	end function
	
	public overloads function start() as boolean
		thread = new thread(addressof serverAngel)
		thread.start()
		' Polls every 16 ms until the server is active or the thread has ended.
		while thread.isAlive() andAlso not(active())
			sleep(16)
		end while
		' a start that failed has ended the thread without the server becoming active.
		return active()
	end function
	
	
end class

public class tcpServer2
	inherits tcpServerAngel
	
	''' <summary>
	''' Adds the handle's timer3 registration id and a flag that says whether it is off timer3.
	''' </summary>
	public class talkHandle
		inherits tcpServer.talkHandle
		protected friend _timer3Index as guid
		protected friend removed as boolean
		overrides public sub initial()
			mybase.initial()
			' An empty id with removed set to true marks a handle that was never scheduled, so
			' handlecall skips removecall for it.
			_timer3Index = guid.Empty
			removed = true
		end sub
		overrides public sub reset()
			mybase.reset()
		end sub
	end class
	''' <summary>
	''' Timer3 calls this repeatedly with the handle. The handle is taken off timer3 and reset when
	''' the base call returns false and one of these holds: an external signal, a closed client, or
	''' idle time above livetime.
	''' </summary>
	protected friend sub handlecall(byref obj as object)
		dim handle as talkHandle = nothing
		handle = convertor.convertor.cast(of talkHandle)(obj, false)
		_debug.assert(handle isnot nothing, "should not call tcpServer2.handlecall without a talkHandle2.")
		if not(mybase.handlecall(obj)) _
			andAlso (_extsignal _
			orElse tcpTransBase.clientClosed(handle.client) _
			orElse _time.ticksToMilliseconds (now.ticks) - handle._blanktime > livetime) then
			if not(handle.removed) then
				' Starthandle stores the id only after addcall returns, and this callback can run
				' before then; the loop waits for the id to be stored.
				while handle._timer3Index = guid.empty
					sleep(16)
				end while
				_debug.assert(timer3.removecall(handle._timer3Index), "timer3.removecall(handle._timer3Index) returns false. timer3Index = " & convert.tostring(handle._timer3Index))
				handle._timer3Index = guid.empty
			end if
			handle.reset()
		end if
	end sub
	protected friend overrides  sub starthandle(byval obj as tcpServer.talkHandle)
		dim handle as talkHandle = nothing
		handle = convertor.convertor.cast(of talkHandle)(obj, true)
		' Removed is cleared before addcall, so a callback that fires early takes the removal path
		' and waits for the id.
		handle.removed = false
		handle._timer3Index = timer3.addcall(addressOf handlecall, 8, handle)
		_debug.assert(handle._timer3Index <> guid.empty, "cannot add handle to timer3 call.")
	end sub
	protected friend overrides  function generatehandleInstance() as tcpServer.talkHandle
		return new talkHandle()
	end function
	
	
	public property threadCount() as long
		get
			return timer3.threadCount
		end get
		set (byval value as long)
			timer3.threadCount = value
		end set
	end property
	
end class
