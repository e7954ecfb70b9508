imports nettalk
imports common
imports std

namespace Global.storoomc

''' <summary>
''' Wraps a tcpServer2 and turns each received request into one call on the slices storage object.
''' The reply always begins with a status token, "suc", "fal" or "unk", and some commands follow it
''' with result fields. The class never assigns slices itself, so a derived class must set it before
''' any request arrives, because every command branch calls it directly.
''' </summary>
public class storserver
    ''' <summary>
    ''' Because the field is declared WithEvents, the Handles clause on server_receive follows
    ''' whatever tcpServer2 is assigned here, and setting the field to nothing detaches the handler.
    ''' </summary>
    protected WithEvents server as tcpServer2 = nothing
    ''' <summary>
    ''' Every storage operation the protocol exposes goes through this object, and the handler uses
    ''' its boolean result to choose between "suc" and "fal".
    ''' </summary>
    protected slices as storageInterface = nothing

    ''' <summary>
    ''' Stops and releases the server without logging, and start calls it when the listener fails to
    ''' start. Afterwards server is nothing, so start and health need a new server assigned before
    ''' they are used again.
    ''' </summary>
    protected overridable sub shutdown()
        if not (server is nothing) then
            server.stop()
            server = nothing
        end if
    end sub

    ''' <summary>
    ''' The parameterless start listens on this port, so with this base implementation it passes 0;
    ''' a derived class overrides it to pick the port.
    ''' </summary>
    protected overridable function serverport() as Integer
        return 0
    end function

    ''' <summary>
    ''' Performs the same teardown as shutdown, but first logs an information message; unlike
    ''' shutdown, it is public and not overridable.
    ''' </summary>
    public sub [stop]()
        _errorHandle.raiseError("storserver.server will be stop, waiting for all the connections to be shutdown...", errorHandle.errorType.information, chrw(0), false, 0)

        if not (server is nothing) then
            server.stop()
            server = nothing
        end if
    end sub

    ''' <summary>
    ''' Requires an existing server object, which the constructor creates. A start failure is logged
    ''' as fatal and followed by shutdown, which clears server.
    ''' </summary>
    protected sub start(port as integer)
        _debug.assert(not (server is nothing), "storserver.server is nothing before start.")

        ' A listener that is already active is stopped before the port is changed, so calling
        ' start again restarts it on the new port.
        if server.active() then
            server.stop()
        end if

        server.port = port
        _errorHandle.raiseError("storserver.server will be started on port " & convert.tostring(server.port), errorHandle.errorType.information, chrw(0), false, 0)
        if not server.start() then
            _errorHandle.raiseError("storserver.server failed, start shutdown...", errorHandle.errorType.fatal, chrw(0), false, 0)
            shutdown()
        end if
    end sub

    public sub start()
        start(serverport())
    end sub

    ''' <summary>
    ''' Passes the check straight to the server, so server must not be nothing, as it is after stop
    ''' or after a failed start.
    ''' </summary>
    public function health() as boolean
        return server.health()
    end function

    ''' <summary>
    ''' Only logs a warning. Every caller returns right after it, so a request whose reply could not
    ''' be built gets no reply at all.
    ''' </summary>
    protected sub senddataInsertErrorHandle(byval e as string)
        _errorHandle.raiseError("cannot insert data to senddata, " & e, errorHandle.errorType.warning, chrw(0), false, 1)
    end sub

    ''' <summary>
    ''' Handles one request. Field 0 holds the command, which picks one slices call, and the
    ''' matching reply is built in senddata and sent back once at the end through handle.return.
    ''' </summary>
    private sub server_receive(byval handle as tcpServer2.talkHandle) handles server.receive
        _debug.assert(not (handle is nothing), "handle is nothing when server_receive.")

        dim receiveData as nettransData = handle.receiveData
        ' A request with no fields is logged and dropped without any reply, since the early return
        ' skips handle.return.
        if receiveData.fieldCount() <= 0 then
            _errorHandle.raiseError("receiveData.fieldCount=0, receive empty data, ignore request.", errorHandle.errorType.exclamation, chrw(0), false, 0)
            return
        end if

        dim cmd as string = nothing
        ' Commands are lowercased before matching, so "CAP" and "cap" select the same branch.
        cmd = receiveData.take(of string)(0).tolower()
        _debug.assert(not (stringUtils.isemptystring(cmd)), "cmd is nothing or emptystring.")

        ' A fresh reply object is built for each request, so fields never carry over from an
        ' earlier request.
        dim senddata as nettransData = nothing
        senddata = new nettransData()

        ' Per-command logging, with the client's address and port, happens only in debug mode.
        if _debug.isdebugmode() then
            _errorHandle.raiseError("receive command " & cmd & " from " & handle.remoteAddress() & ":" & convert.tostring(handle.remotePort()), errorHandle.errorType.information, chrw(0), false, 0)
        end if

        ' Each branch reads its arguments from fields 1 and up, calls slices, and writes "suc"
        ' plus any results, or just "fal". Numbers travel as decimal strings, so a capacity of
        ' 1048576 is answered with the fields "suc" and "1048576".
        select case cmd
        case "cap"
            ' Field counts are checked only through _debug.assert, and the branch then reads the
            ' fields it needs.
            _debug.assert(receiveData.fieldCount() = 1, "receiveData.fieldCount<>1 when check capacity.")
            dim cap as ulong
            if slices.capacity(cap) then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when check capacity.")
                    return
                end if
                if not senddata.insert(of string)(convert.tostring(cap)) then
                    senddataInsertErrorHandle("cannot insert cap when check capacity.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when check capacity.")
                    return
                end if
            end if
        case "vsz"
            _debug.assert(receiveData.fieldCount() = 1, "receiveData.fieldCount<>1 when check valuesize.")
            dim vsz as ulong
            if slices.valuesize(vsz) then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when check valuesize.")
                    return
                end if
                if not senddata.insert(of string)(convert.tostring(vsz)) then
                    senddataInsertErrorHandle("cannot insert size when check valuesize.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when check valuesize.")
                    return
                end if
            end if
        ' The key comes from field 1, and the reply carries only the outcome of slices.delete.
        case "del"
            _debug.assert(receiveData.fieldCount() = 2, "receiveData.fieldCount<>2 when delete, no key data available.")
            dim key as string = nothing
            key = receiveData.take(of string)(1)

            if slices.delete(key) then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when delete.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when delete.")
                    return
                end if
            end if
        ' Field 1 is read as the key string and field 2 as raw bytes, which are passed unchanged
        ' to slices.write. The reply carries only the status.
        case "wrt"
            _debug.assert(receiveData.fieldCount() = 3, "receiveData.fieldCount<>3 when write, no key-value data available.")
            dim key as string = nothing
            key = receiveData.take(of string)(1)
            dim value as bytes = nothing
            value = receiveData.take(2)

            if slices.write(key, value) then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when write.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when write.")
                    return
                end if
            end if
        ' Takes the same key and value layout as "wrt", but calls slices.modify instead of write.
        case "mod"
            _debug.assert(receiveData.fieldCount() = 3, "receiveData.fieldCount<>3 when modify, no key-value data available.")
            dim key as string = nothing
            key = receiveData.take(of string)(1)
            dim value as bytes = nothing
            value = receiveData.take(2)

            if slices.modify(key, value) then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when modify.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when modify.")
                    return
                end if
            end if
        ' On success the value follows "suc" as a raw bytes field and is not converted to a
        ' string, unlike the numeric results of other commands.
        case "rad"
            _debug.assert(receiveData.fieldCount() = 2, "receiveData.fieldCount<>2 when read, no key available.")
            dim key as string = nothing
            key = receiveData.take(of string)(1)
            dim buff as bytes = nothing

            if slices.read(key, buff) then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when read.")
                    return
                end if
                if not senddata.insert(buff) then
                    senddataInsertErrorHandle("cannot insert buff when read.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when read.")
                    return
                end if
            end if
        ' The reply carries only the status returned by slices.seek for the key in field 1.
        case "sek"
            _debug.assert(receiveData.fieldCount() = 2, "receiveData.fieldCount<>2 when read, no key available.")
            dim key as string = nothing
            key = receiveData.take(of string)(1)

            if slices.seek(key) then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when seek.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when seek.")
                    return
                end if
            end if
        ' On success the reply is "suc", then the key count, then each key in vector order; for
        ' example, keys a and b give "suc", "2", "a", "b", so the client knows from the count how
        ' many fields follow.
        case "lst"
            _debug.assert(receiveData.fieldCount() = 1, "receiveData.fieldCount<>1 when list.")
            dim keys as vector(of string) = nothing
            ' keys starts as nothing and is used directly after a true return, so slices.list must
            ' fill it whenever it succeeds.
            if slices.list(keys) then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when list.")
                    return
                end if
                if not senddata.insert(of string)(convert.tostring(keys.size())) then
                    senddataInsertErrorHandle("cannot insert keys.size() when list.")
                    return
                end if
                for i as integer = 0 to keys.size() - 1
                    ' If any single key cannot be appended, the handler returns and the client
                    ' receives no partial list.
                    if not senddata.insert(of string)(keys.at(i)) then
                        senddataInsertErrorHandle("cannot insert keys(" & convert.tostring(i) & ") when list.")
                        return
                    end if
                next
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when list.")
                    return
                end if
            end if
        ' On success the reply is "suc", the total slice count and the unhealthy count; for
        ' example, 8 slices with 1 unhealthy give "suc", "8", "1".
        case "sts"
            _debug.assert(receiveData.fieldCount() = 1, "receiveData.fieldCount<>1 when check status.")
            dim allSlicesCount as ulong
            dim unhealthSlicesCount as ulong
            if slices.status(allSlicesCount, unhealthSlicesCount) then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when check status.")
                    return
                end if
                if not senddata.insert(of string)(convert.tostring(allSlicesCount)) then
                    senddataInsertErrorHandle("cannot insert all_slice_count when check status.")
                    return
                end if
                if not senddata.insert(of string)(convert.tostring(unhealthSlicesCount)) then
                    senddataInsertErrorHandle("cannot insert unhealth_slice_count when check status.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when check status.")
                    return
                end if
            end if
        ' This branch and the ones after it, up to "szf", take no arguments and map the boolean
        ' from slices straight to "suc" or "fal".
        case "opn"
            _debug.assert(receiveData.fieldCount() = 1, "receiveData.fieldCount<>1 when open.")
            if slices.open() then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when open.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when open.")
                    return
                end if
            end if
        case "cls"
            _debug.assert(receiveData.fieldCount() = 1, "receiveData.fieldCount<>1 when close.")
            if slices.close() then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when close.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when close.")
                    return
                end if
            end if
        case "hlt"
            _debug.assert(receiveData.fieldCount() = 1, "receiveData.fieldCount<>1 when check health.")
            if slices.health() then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when check health.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when check health.")
                    return
                end if
            end if
        ' For query commands such as "ful", "hlt" and "emp", "fal" means slices returned false.
        ' The client cannot tell a false condition from a failed call.
        case "ful"
            _debug.assert(receiveData.fieldCount() = 1, "receiveData.fieldCount<>1 when check full.")
            if slices.full() then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when check full.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when check full.")
                    return
                end if
            end if
        case "rtr"
            _debug.assert(receiveData.fieldCount() = 1, "receiveData.fieldCount<>1 when retire.")
            if slices.retire() then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when retire.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when retire.")
                    return
                end if
            end if
        case "emp"
            _debug.assert(receiveData.fieldCount() = 1, "receiveData.fieldCount<>1 when check emtpy.")
            if slices.empty() then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when check emtpy.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when check empty.")
                    return
                end if
            end if
        ' Field 1 is the key, and on success the size follows "suc" as a decimal string.
        case "szf"
            _debug.assert(receiveData.fieldCount() = 2, "receiveData.fieldCount<>2 when get sizeof.")
            dim key as string = nothing
            key = receiveData.take(of string)(1)
            dim size as ulong
            if slices.sizeof(key, size) then
                if not senddata.insert(of string)("suc") then
                    senddataInsertErrorHandle("cannot insert protocol.success when get sizeof.")
                    return
                end if
                if not senddata.insert(of string)(convert.tostring(size)) then
                    senddataInsertErrorHandle("cannot insert size when get sizeof.")
                    return
                end if
            else
                if not senddata.insert(of string)("fal") then
                    senddataInsertErrorHandle("cannot insert protocol.fail when get sizeof.")
                    return
                end if
            end if
        ' An unrecognised command gets the single field "unk", and the reply is still sent.
        case else
            if not senddata.insert(of string)("unk") then
                senddataInsertErrorHandle("cannot insert protocol.unknown.")
                return
            end if
        end select

        ' The reply is sent only here, after the select. A send failure is logged as fatal
        ' together with the reply's contents.
        if not handle.[return](senddata) then
            _errorHandle.raiseError("cannot reply data to client, data = " & senddata.display(), errorHandle.errorType.fatal, chrw(0), false, 0)
        end if
    end sub

    ''' <summary>
    ''' The field initializer leaves server as nothing when the constructor body runs, so the
    ''' constructor creates a new tcpServer2 and sets its holdtime and livetime. slices is not
    ''' assigned here.
    ''' </summary>
    public sub new()
        if not (server is nothing) then
            server.stop()
        else
            server = new tcpServer2()
        end if

        server.holdtime = 60000
        server.livetime = 4800000
    end sub
end class

end namespace
