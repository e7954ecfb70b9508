imports std

namespace Global.storoomc

''' <summary>
''' Every member reports success or failure through its boolean return and hands back results
''' through its byref parameters, so a caller such as storserver checks the return before using any
''' out value.
''' </summary>
public interface storageInterface
    function read(byval key as string, byref buff as bytes) as boolean
    function write(byval key as string, byval buff as bytes) as boolean
    function delete(byval key as string) as boolean
    function seek(byval key as string) as boolean
    function list(byref keys as vector(of string)) as boolean
    function modify(byval key as string, byval buff as bytes) as boolean
    function sizeof(byval key as string, byref size as ulong) as boolean

    function open() as boolean
    function close() as boolean

    function full() as boolean
    function health() as boolean
    function retire() as boolean
    function empty() as boolean

    function capacity(byref cap as ulong) as boolean
    function valuesize(byref size as ulong) as boolean
    ''' <summary>
    ''' Both counts come back from one call; storserver's "sts" reply sends them in this order, the
    ''' total count first and then the unhealthy count.
    ''' </summary>
    function status(byref allSlicesCount as ulong, byref unhealthSlicesCount as ulong) as boolean
end interface

end namespace
