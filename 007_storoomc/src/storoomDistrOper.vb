' Spreads a key-value store over a vector of slice stores and presents them as one
' storageInterface. A write goes whole to one healthy, non-full slice found from a random starting
' point. Every other operation fans out to all slices through the inherited distrOperation, with
' one small info class per operation that runs the call on its slice and merges the answer into a
' shared return value: AND for state checks, OR for seek and delete, sums for sizes, concatenation
' for reads and appending for lists. A background thread started by start maintains the
' unhealthy-slice list that isHealthSlice consults, so listed slices are skipped by writes and
' fan-outs. When enablecache is set, reads consult per-key and whole-store caches, and
' cacheUpdater adjusts them after each successful operation.
Imports System.Math
Imports base
Imports nettalk
Imports std
Imports common

Public Class storoomDistrOper
    Inherits distributeOperation
    Implements storageInterface

    ''' <summary>
    ''' Number of mutex buckets for modify. A key's bucket is its signing value Mod 2047, so indexes
    ''' run from 0 to 2046, and unrelated keys that share a bucket wait on each other.
    ''' </summary>
    Public Const maxModifyingMutexCount As Integer = 2047

    ''' <summary>
    ''' Entry limit for the per-key caches (value, seek and sizeof); the whole-store caches are
    ''' built with room for one entry.
    ''' </summary>
    Public Const cachesize As Integer = 1024

    ''' <summary>
    ''' Pause passed to base.sleep between cleaner passes; it is only taken when no slice is listed
    ''' as unhealthy.
    ''' </summary>
    Public cleanInterval As Int64 = 16000

    ''' <summary>
    ''' When False, every cache lookup is bypassed and every cacheUpdater call does nothing, so all
    ''' answers come straight from the slices.
    ''' </summary>
    Public enablecache As Boolean = False

    ''' <summary>
    ''' Hold time handed to the base distrOperation whenever a caller passes -1, which is the
    ''' default.
    ''' </summary>
    Public distributeOperationHoldtime As Int64 = defaultHoldTime

    ' return true if slice healthstatus changed to health.
    Protected Friend Delegate Function sliceHealthStatusChangeDelegate(ByRef slice As storageInterface) As Boolean

    ' running thread if clean slices unhealth status and call sliceUnhealthHandle and sliceHealthHandle
    Protected Friend slicesCleanerThread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' Optional hooks called by the cleaner: sliceUnhealthHandle when an unlisted slice reports
    ''' unhealthy, and sliceHealthHandle when a listed slice reports healthy. A False return leaves
    ''' the slice's listing unchanged for that pass.
    ''' </summary>
    Protected Friend sliceUnhealthHandle As sliceHealthStatusChangeDelegate = Nothing
    Protected Friend sliceHealthHandle As sliceHealthStatusChangeDelegate = Nothing

    ' slices[i] is a storoom slice. if slice[i] == null then slice has closed.
    Public slices As vector(Of storageInterface) = Nothing
    ' previous slices which is unhealth.
    Private unhealthSlices As vector(Of storageInterface) = Nothing

    ' protected value cache, unlock while write delete and modify role, read only when read role.
    Protected Friend valuecache As cacheManager(Of String, bytes) = Nothing
    ' protected seek cache, unlock while write delete and modify role, read only in seek role.
    Protected Friend seekcache As cacheManager(Of String, Boolean) = Nothing
    ' protected capacity cache, clear cache while modify, write and open.
    Protected Friend capacitycache As cacheManager(Of String, UInt64) = Nothing
    ' protected empty cache, clear cache while modify, write, retire, close.
    Protected Friend emptycache As cacheManager(Of String, Boolean) = Nothing
    ' protected full cache, clear cache while modify, write, retire, close.
    Protected Friend fullcache As cacheManager(Of String, Boolean) = Nothing
    ' protected valuesize cache, clear cache while modify, write, delete, retire, close and open.
    Protected Friend valuesizecache As cacheManager(Of String, UInt64) = Nothing
    ' protected sizeof cache, clear cache while modify, write, delete, retire, close.
    Protected Friend sizeofcache As cacheManager(Of String, UInt64) = Nothing

    ' protected modifying lock, avoid modified values been writen by other threads.
    Protected Friend modifying As map(Of UInt32, Threading.Mutex) = Nothing

    ''' <summary>
    ''' Answers by reference identity: a slice counts as healthy unless the same object is in
    ''' unhealthSlices. It never calls slice.health() itself, so a slice stays usable until the
    ''' cleaner lists it.
    ''' </summary>
    Protected Function isHealthSlice(ByVal slice As storageInterface) As Boolean
        Dim i As Int32
        Dim size As Int64
        ' The cleaner changes the list under the same lock.
        SyncLock unhealthSlices
            size = unhealthSlices.size()
            For i = 0 To size - 1
                If unhealthSlices.at(i) Is slice Then
                    Exit For
                End If
            Next
        End SyncLock

        ' A loop that finds no match leaves i equal to size. An empty list (For 0 To -1) leaves i
        ' at 0, which also equals size, so both cases give True; a match exits early with i below
        ' size.
        Return i = size
    End Function

    ''' <summary>
    ''' Background loop run by start. Each pass first re-checks the listed slices and removes those
    ''' now healthy, then checks all slices and lists those newly unhealthy. On Error Resume Next
    ''' makes a runtime error skip to the next statement instead of ending the thread.
    ''' </summary>
    Protected Sub slicesCleaner()
        On Error Resume Next
        SyncLock unhealthSlices
            ' Seeds the list with every current slice. None of them counts as healthy until a pass
            ' sees its health() return True and, when set, sliceHealthHandle accepts it.
            unhealthSlices.push_back(slices)
        End SyncLock
        Do
            Dim i As Int32 = 0
            ' The index only advances when nothing is erased, because erase(i) shifts the next
            ' entry into position i.
            While i < unhealthSlices.size()
                If unhealthSlices.at(i).health() Then
                    If Not sliceHealthHandle Is Nothing Then
                        If Not sliceHealthHandle(unhealthSlices.at(i)) Then
                            raiseError("sliceHealthHandle returns false.", errorHandle.errorType.system, ChrW(0), False, 0)
                            ' The slice stays listed and is checked again on the next pass.
                            i += 1
                            Continue While
                        End If
                    End If
                    ' The erase happens under the same lock isHealthSlice takes, so a lookup never
                    ' sees the list mid-change.
                    SyncLock unhealthSlices
                        assert(unhealthSlices.[erase](i), "unhealthSlices.erase(i) returns false.")
                    End SyncLock
                    cacheUpdater.slicesCleaner(Me)
                Else
                    i += 1
                End If
            End While

            ' Second sweep, over all slices, including any just restored above.
            i = 0
            While i < slices.size()
                If Not slices.at(i).health() Then
                    If Not sliceUnhealthHandle Is Nothing Then
                        If Not sliceUnhealthHandle(slices.at(i)) Then
                            raiseError("sliceUnhealthHandle returns false.", errorHandle.errorType.system, ChrW(0), False, 0)
                            i += 1
                            Continue While
                        End If
                        ' The handler may have recovered the slice itself; if health() now passes,
                        ' the slice is not listed.
                        If slices.at(i).health() Then
                            i += 1
                            Continue While
                        End If
                    End If
                    ' Here isHealthSlice means "not already listed", which keeps a slice from
                    ' being pushed twice over successive passes.
                    If isHealthSlice(slices.at(i)) Then
                        SyncLock unhealthSlices
                            assert(unhealthSlices.push_back(slices.at(i)), "thisroundUnhealth.push_back(slices(i)) returns false.")
                        End SyncLock
                        cacheUpdater.slicesCleaner(Me)
                    End If
                    i += 1
                Else
                    i += 1
                End If
            End While

            ' While any slice is listed unhealthy, passes run back to back with no pause.
            If unhealthSlices.size() = 0 Then
                base.sleep(CInt(cleanInterval))
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Must be called for the cleaner to run. Until then unhealthSlices stays empty, so every
    ''' non-null slice counts as healthy.
    ''' </summary>
    Public Overridable Sub start()
        slicesCleanerThread = New System.Threading.Thread(AddressOf slicesCleaner)
        slicesCleanerThread.Start()
    End Sub

    ''' <summary>
    ''' Replaces key by deleting it from every slice and then writing buff into one slice chosen by
    ''' write, which is returned through slice. A null buff returns False with nothing touched.
    ''' Because of AndAlso, nothing is written if no slice reports the delete. write's cache update
    ''' runs first, then cacheUpdater.modify overrides it with the new value and size.
    ''' </summary>
    Protected Function modify(ByVal key As String, ByVal buff As bytes, ByRef slice As storageInterface, _
                              ByVal slices As vector(Of storageInterface)) As Boolean
        assert(Not slices Is Nothing, "slices is nothing before modify")
        If buff Is Nothing Then
            Return False
        End If

        Dim rtn As Boolean
        rtn = delete(key, slices) AndAlso write(key, buff, slice)
        If rtn Then
            cacheUpdater.modify(Me, key, buff, slice)
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Holds the key's mutex bucket across the seek and the delete-then-write, so two modify calls
    ''' on the same key cannot interleave. Plain write and delete calls do not take this mutex. A
    ''' key found on no slice is simply written.
    ''' </summary>
    Public Overridable Function modify(ByVal key As String, ByVal buff As bytes) As Boolean _
        Implements storageInterface.modify
        Dim rtn As Boolean
        ' Example: a signing value of 5000 gives 5000 Mod 2047 = 906, so the call uses bucket 906.
        Dim index As UInt32 = CUInt(signing(key) Mod maxModifyingMutexCount)
        assert(modifying.data(index).WaitOne(), "cannot lock mutex to modify key " + key)
        If seek(key, slices) Then
            rtn = modify(key, buff, Nothing, slices)
        Else
            rtn = write(key, buff, Nothing)
        End If
        modifying.data(index).ReleaseMutex()

        Return rtn
    End Function

    ''' <summary>
    ''' allcount is the number of entries in slices and unhealthcount the number the cleaner
    ''' currently lists. Both are read without taking the lock, and the result is always True.
    ''' </summary>
    Public Overridable Function status(ByRef allcount As UInt64, ByRef unhealthcount As UInt64) As Boolean _
        Implements storageInterface.status
        allcount = slices.size()
        unhealthcount = unhealthSlices.size()
        Return True
    End Function

    ''' <summary>
    ''' Picks one slice and writes the whole value there. The scan starts at a random index, wraps
    ''' to 0 at the end and stops on returning to the start, so each index is tried once; with 4
    ''' slices and a start of 2 the order is 2, 3, 0, 1. If none qualifies, slice is left holding
    ''' the last one examined.
    ''' </summary>
    Protected Function write(ByVal key As String, ByVal buff As bytes, ByRef slice As storageInterface, _
                             ByVal slices As vector(Of storageInterface)) As Boolean
        Dim found As Boolean = False
        Dim i As Int32
        Dim startIndex As Int32 = CInt(base.rnd(0, slices.size(), True, True))
        i = startIndex
        Do
            slice = slices.at(i)
            ' A null, full or unhealthy slice is skipped.
            If Not slice Is Nothing AndAlso isHealthSlice(slice) AndAlso Not slice.full() Then
                found = True
                Exit Do
            End If
            i += 1
            If i >= slices.size() Then
                i = 0
            End If
        Loop While i <> startIndex

        If Not found Then
            raiseError("cannot get an empty and health slice to write in.", errorHandle.errorType.warning, ChrW(0), False, 0)
            Return False
        End If

        ' A slice that said it was not full may still refuse, and no other slice is tried then. In
        ' the message, i is the chosen slice's index in slices.
        If Not slice.write(key, buff) Then
            raiseError("cannot write data to a not full slice, key " + key + ", slice ID " + Convert.ToString(i), _
                       errorHandle.errorType.warning, ChrW(0), False, 0)
            Return False
        End If

        ' Runs only after a successful slice write, so the caches are adjusted only for data that
        ' was stored.
        cacheUpdater.write(Me, key, buff)
        Return True
    End Function

    Protected Overridable Function write(ByVal key As String, ByVal buff As bytes, ByRef slice As storageInterface) As Boolean
        Return write(key, buff, slice, slices)
    End Function

    Public Overridable Function write(ByVal key As String, ByVal buff As bytes) As Boolean _
        Implements storageInterface.write
        Return write(key, buff, Nothing)
    End Function

    ''' <summary>
    ''' Bundles arg with the slice vector into one pair so each info's initialInfo can pick its
    ''' slice by index, then runs slices.size() operations through the base class. A holdtime of -1
    ''' means distributeOperationHoldtime.
    ''' </summary>
    Protected Overridable Overloads Function distrOperation(Of infoType As distrInfo(Of argType, returnType), argType, returnType) _
                            (ByRef arg As argType, ByRef rtn As returnType, _
                             ByRef createInfo As createInfoDelegate(Of infoType, pair(Of argType, vector(Of storageInterface)), returnType), _
                             ByVal slices As vector(Of storageInterface), _
                             Optional ByVal holdtime As Int64 = -1) As Boolean
        assert(Not slices Is Nothing, Nothing)
        If holdtime = -1 Then
            holdtime = distributeOperationHoldtime
        End If

        Dim p As pair(Of argType, vector(Of storageInterface)) = Nothing
        p = pair.make_pair(arg, slices)
        Return MyBase.distrOperation(Of infoType, pair(Of argType, vector(Of storageInterface)), returnType) _
                            (p, rtn, createInfo, slices.size(), holdtime)
    End Function

    ''' <summary>
    ''' rtn starts True, and any finished slice whose retire returns False makes the result False.
    ''' Caches are reset only when the fan-out completes.
    ''' </summary>
    Protected Function retire(ByVal slices As vector(Of storageInterface)) As Boolean
        Dim arg As Boolean = False
        Dim rtn As Boolean = True
        If Not distrOperation(Of retireInfo, Boolean, Boolean)(arg, rtn, AddressOf retireInfo.createInfo, slices) Then
            raiseError("cannot finish distrOperation when retire", errorHandle.errorType.warning, ChrW(0), False, 0)
            Return False
        End If

        cacheUpdater.retire(Me)
        Return rtn
    End Function

    Public Overridable Function retire() As Boolean Implements storageInterface.retire
        Return retire(slices)
    End Function

    ''' <summary>
    ''' True unless a finished slice reports non-empty (emptyInfo ANDs the results). When the
    ''' fan-out cannot finish, the answer is True and nothing is cached.
    ''' </summary>
    Protected Function empty(ByVal slices As vector(Of storageInterface)) As Boolean
        Dim rtn As Boolean = True
        ' The whole-store caches hold one entry under a fixed key. A hit returns at once without
        ' touching the slices.
        If enablecache AndAlso emptycache.[get]("", rtn) Then
            Return rtn
        End If

        Dim arg As Boolean = False
        If Not distrOperation(Of emptyInfo, Boolean, Boolean)(arg, rtn, AddressOf emptyInfo.createInfo, slices) Then
            raiseError("cannot finish distrOperation when check empty", errorHandle.errorType.warning, ChrW(0), False, 0)
            Return True
        End If

        cacheUpdater.empty(Me, rtn)
        Return rtn
    End Function

    Public Overridable Function empty() As Boolean Implements storageInterface.empty
        Return empty(slices)
    End Function

    ''' <summary>
    ''' Reports only whether the slice vector exists, not the health of individual slices, which the
    ''' cleaner tracks.
    ''' </summary>
    Protected Function health(ByVal slices As vector(Of storageInterface)) As Boolean
        Return Not slices Is Nothing
    End Function

    Public Overridable Function health() As Boolean Implements storageInterface.health
        Return health(slices)
    End Function

    Protected Function close(ByVal slices As vector(Of storageInterface)) As Boolean
        ' The cleaner is stopped before the slices close; a close after a close finds none.
        If slicesCleanerThread IsNot Nothing Then
            slicesCleanerThread.Abort()
            slicesCleanerThread = Nothing
        End If

        ' Closes every slice, ANDing the results onto a True start. Once the fan-out finishes,
        ' every cache is cleared.
        Dim arg As Boolean = False
        Dim rtn As Boolean = True
        If Not distrOperation(Of closeInfo, Boolean, Boolean)(arg, rtn, AddressOf closeInfo.createInfo, slices) Then
            raiseError("cannot finish distrOperation when close", errorHandle.errorType.warning, ChrW(0), False, 0)
            Return False
        End If

        cacheUpdater.close(Me)
        Return rtn
    End Function

    Public Overridable Function close() As Boolean Implements storageInterface.close
        Return close(slices)
    End Function

    ''' <summary>
    ''' Opens every slice and ANDs the results; openInfo also raises a warning for each slice that
    ''' fails. Afterwards only the capacity and valuesize caches are cleared, so cached values,
    ''' seeks and sizes survive an open.
    ''' </summary>
    Protected Function open(ByVal slices As vector(Of storageInterface)) As Boolean
        Dim arg As Boolean = False
        Dim rtn As Boolean = True
        If Not distrOperation(Of openInfo(Of Boolean), Boolean, Boolean) _
                            (arg, rtn, AddressOf openInfo(Of Boolean).createInfo, slices) Then
            raiseError("cannot finish distrOperation when open", errorHandle.errorType.warning, ChrW(0), False, 0)
            Return False
        End If

        cacheUpdater.open(Me)
        Return rtn
    End Function

    Public Overridable Function open() As Boolean Implements storageInterface.open
        Return open(slices)
    End Function

    ''' <summary>
    ''' True if any finished slice reports the key (seekInfo ORs onto a False start). The answer,
    ''' found or not, is cached per key.
    ''' </summary>
    Protected Function seek(ByVal key As String, ByVal slices As vector(Of storageInterface)) As Boolean
        Dim rtn As Boolean = False
        If enablecache AndAlso seekcache.[get](key, rtn) Then
            Return rtn
        End If

        If Not distrOperation(Of seekInfo, String, Boolean)(key, rtn, AddressOf seekInfo.createInfo, slices) Then
            raiseError("cannot finish distrOperation when seek", errorHandle.errorType.warning, ChrW(0), False, 0)
            Return False
        End If

        cacheUpdater.seek(Me, key, rtn)
        Return rtn
    End Function

    Public Overridable Function seek(ByVal key As String) As Boolean Implements storageInterface.seek
        Return seek(key, slices)
    End Function

    ''' <summary>
    ''' A cache hit returns the cached bytes. Otherwise the result is the concatenation of the data
    ''' each slice returns for key. If no slice's read succeeds, buff stays Nothing and False is
    ''' returned; only a non-null result is cached.
    ''' </summary>
    Protected Function read(ByVal key As String, ByRef buff As bytes, ByVal slices As vector(Of storageInterface)) As Boolean
        If enablecache AndAlso valuecache.[get](key, buff) Then
            Return True
        End If

        Dim rtn As Boolean = False
        ' readInfo appends the data of every slice whose read succeeds, onto an empty buffer.
        buff = Nothing
        If Not distrOperation(Of readInfo, String, bytes)(key, buff, AddressOf readInfo.createInfo, slices) Then
            raiseError("cannot finish distrOperation when read", errorHandle.errorType.warning, ChrW(0), False, 0)
            rtn = False
        ElseIf buff Is Nothing Then
            rtn = False
        Else
            cacheUpdater.read(Me, key, buff)
            rtn = True
        End If

        Return rtn
    End Function

    Public Overridable Function read(ByVal key As String, ByRef buff As bytes) As Boolean Implements storageInterface.read
        Return read(key, buff, slices)
    End Function

    ''' <summary>
    ''' Reuses a passed vector after clearing it, or creates one, and listInfo appends each slice's
    ''' key list into it. Nothing here removes a key that several slices hold, and no cache is kept
    ''' for lists.
    ''' </summary>
    Protected Function list(ByRef l As vector(Of String), ByVal slices As vector(Of storageInterface)) As Boolean
        If l Is Nothing Then
            l = New vector(Of String)()
        Else
            l.clear()
        End If

        Dim arg As Boolean = False
        If Not distrOperation(Of listInfo, Boolean, vector(Of String))(arg, l, AddressOf listInfo.createInfo, slices) Then
            raiseError("cannot finish distrOperation when list", errorHandle.errorType.warning, ChrW(0), False, 0)
            Return False
        End If

        Return True
    End Function

    Public Overridable Function list(ByRef l As vector(Of String)) As Boolean Implements storageInterface.list
        Return list(l, slices)
    End Function

    ''' <summary>
    ''' True if at least one finished slice deleted the key (deleteInfo ORs). Caches change only
    ''' when something was deleted, so a miss leaves cached answers as they were.
    ''' </summary>
    Protected Function delete(ByVal key As String, ByVal slices As vector(Of storageInterface)) As Boolean
        Dim rtn As Boolean = False
        If Not distrOperation(Of deleteInfo, String, Boolean)(key, rtn, AddressOf deleteInfo.createInfo, slices) Then
            raiseError("cannot finish distrOperation when delete", errorHandle.errorType.warning, ChrW(0), False, 0)
            Return False
        End If

        If rtn Then
            cacheUpdater.delete(Me, key)
        End If
        Return rtn
    End Function

    Public Overridable Function delete(ByVal key As String) As Boolean Implements storageInterface.delete
        Return delete(key, slices)
    End Function

    ''' <summary>
    ''' Same shape as empty: the AND of every finished slice's full() onto a True start. The store
    ''' reads full only when no finished slice has room, which matches write needing just one
    ''' non-full slice. Returns True when the fan-out cannot finish.
    ''' </summary>
    Protected Function full(ByVal slices As vector(Of storageInterface)) As Boolean
        Dim rtn As Boolean = True
        If enablecache AndAlso fullcache.[get]("", rtn) Then
            Return rtn
        End If

        Dim arg As Boolean = False
        If Not distrOperation(Of fullInfo, Boolean, Boolean)(arg, rtn, AddressOf fullInfo.createInfo, slices) Then
            raiseError("cannot finish distrOperation when check full", errorHandle.errorType.warning, ChrW(0), False, 0)
            Return True
        End If

        cacheUpdater.full(Me, rtn)
        Return rtn
    End Function

    Public Overridable Function full() As Boolean Implements storageInterface.full
        Return full(slices)
    End Function

    ''' <summary>
    ''' The total capacity is the sum over finished slices; slices reporting 100 and 250 give cap =
    ''' 350. A failed fan-out caches nothing and returns False.
    ''' </summary>
    Protected Function capacity(ByRef cap As UInt64, ByVal slices As vector(Of storageInterface)) As Boolean
        If enablecache AndAlso capacitycache.[get]("", cap) Then
            Return True
        End If

        Dim arg As Boolean = False
        ' capInfo adds each slice's capacity into cap, from zero; a slice whose call fails adds
        ' nothing. valuesize and sizeof sum in the same way.
        cap = 0
        If distrOperation(Of capInfo, Boolean, UInt64)(arg, cap, AddressOf capInfo.createInfo, slices) Then
            cacheUpdater.capacity(Me, cap)
            Return True
        End If

        raiseError("cannot finish distrOperation when check capacity", errorHandle.errorType.warning, ChrW(0), False, 0)
        Return False
    End Function

    Public Overridable Function capacity(ByRef cap As UInt64) As Boolean Implements storageInterface.capacity
        Return capacity(cap, slices)
    End Function

    ''' <summary>
    ''' The sum of each finished slice's valuesize, cached under the single key until a write,
    ''' modify, delete, retire, close, open or slice-list change clears it.
    ''' </summary>
    Protected Function valuesize(ByRef sz As UInt64, ByVal slices As vector(Of storageInterface)) As Boolean
        If enablecache AndAlso valuesizecache.[get]("", sz) Then
            Return True
        End If

        Dim arg As Boolean = False
        sz = 0
        If distrOperation(Of sizeInfo, Boolean, UInt64)(arg, sz, AddressOf sizeInfo.createInfo, slices) Then
            cacheUpdater.valuesize(Me, sz)
            Return True
        End If

        raiseError("cannot finish distrOperation when check valuesize", errorHandle.errorType.warning, ChrW(0), False, 0)
        Return False
    End Function

    Public Overridable Function valuesize(ByRef sz As UInt64) As Boolean Implements storageInterface.valuesize
        Return valuesize(sz, slices)
    End Function

    ''' <summary>
    ''' Sums key's size across slices, since its data may be spread over several: 3 bytes on one
    ''' slice and 5 on another give 8. The result is cached per key.
    ''' </summary>
    Protected Function sizeof(ByVal key As String, ByRef size As UInt64, ByVal slices As vector(Of storageInterface)) As Boolean
        If enablecache AndAlso sizeofcache.[get](key, size) Then
            Return True
        End If

        size = 0
        If distrOperation(Of sizeofInfo, String, UInt64)(key, size, AddressOf sizeofInfo.createInfo, slices) Then
            cacheUpdater.sizeof(Me, key, size)
            Return True
        End If

        raiseError("cannot finish distrOperation when get key value size", errorHandle.errorType.warning, ChrW(0), False, 0)
        Return False
    End Function

    Public Overridable Function sizeof(ByVal key As String, ByRef size As UInt64) As Boolean Implements storageInterface.sizeof
        Return sizeof(key, size, slices)
    End Function

    ''' <summary>
    ''' slices starts empty and is filled from outside. The cleaner list and every cache start empty
    ''' too.
    ''' </summary>
    Public Sub New()
        slices = New vector(Of storageInterface)()
        unhealthSlices = New vector(Of storageInterface)()
        ' The per-key caches get cachesize entries, while the four whole-store caches below get
        ' one each.
        valuecache = New cacheManager(Of String, bytes)(cachesize, True, -1)
        seekcache = New cacheManager(Of String, Boolean)(cachesize, True, -1)
        capacitycache = New cacheManager(Of String, UInt64)(1, True, -1)
        emptycache = New cacheManager(Of String, Boolean)(1, True, -1)
        fullcache = New cacheManager(Of String, Boolean)(1, True, -1)
        valuesizecache = New cacheManager(Of String, UInt64)(1, True, -1)
        sizeofcache = New cacheManager(Of String, UInt64)(cachesize, True, -1)
        modifying = New map(Of UInt32, Threading.Mutex)()
    End Sub

    ''' <summary>
    ''' Keeps the caches consistent. Each shared method runs after a successful operation and
    ''' records the fresh result or clears the entries that operation may have changed.
    ''' </summary>
    Protected Friend Class cacheUpdater
        ' Each call names the instance whose enablecache and caches it acts on.

        Public Shared Sub slicesCleaner(ByVal caller As storoomDistrOper)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.valuesizecache.clear()
                caller.capacitycache.clear()
            End If
        End Sub

        ''' <summary>
        ''' After delete-then-write the new value is fully known, so value, seek and sizeof are set
        ''' directly and the store is marked non-empty. Totals and fullness are dropped so they are
        ''' recomputed.
        ''' </summary>
        Public Shared Sub modify(ByVal caller As storoomDistrOper, ByVal key As String, ByVal buff As bytes, ByVal slice As storageInterface)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.valuecache.add(key, buff)
                caller.seekcache.add(key, True)
                caller.capacitycache.clear()
                caller.emptycache.add("", False)
                caller.fullcache.clear()
                caller.valuesizecache.clear()
                caller.sizeofcache.add(key, buff.size)
            End If
        End Sub

        ''' <summary>
        ''' A write may add to data a slice already holds, so the cached value is dropped rather
        ''' than replaced. A cached size grows by the bytes written, so a cached 10 plus a 4-byte
        ''' write gives 14. A key with no cached size gets none.
        ''' </summary>
        Public Shared Sub write(ByVal caller As storoomDistrOper, ByVal key As String, ByVal buff As bytes)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            Dim size As Int64
            If caller.enablecache Then
                caller.valuecache.[erase](key)
                caller.seekcache.add(key, True)
                caller.capacitycache.clear()
                caller.emptycache.add("", False)
                caller.fullcache.clear()
                caller.valuesizecache.clear()
                If caller.sizeofcache.[get](key, size) Then
                    caller.sizeofcache.add(key, size + buff.size)
                End If
            End If
        End Sub

        ''' <summary>
        ''' After a retire the store is recorded as empty and not full, and everything per-key is
        ''' cleared.
        ''' </summary>
        Public Shared Sub retire(ByVal caller As storoomDistrOper)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.valuecache.clear()
                caller.seekcache.clear()
                caller.capacitycache.clear()
                caller.emptycache.add("", True)
                caller.fullcache.add("", False)
                caller.valuesizecache.clear()
                caller.sizeofcache.clear()
            End If
        End Sub

        Public Shared Sub empty(ByVal caller As storoomDistrOper, ByVal rtn As Boolean)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.emptycache.add("", rtn)
            End If
        End Sub

        ''' <summary>
        ''' Clears every cache, so nothing is known about the store after a close.
        ''' </summary>
        Public Shared Sub close(ByVal caller As storoomDistrOper)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.valuecache.clear()
                caller.seekcache.clear()
                caller.capacitycache.clear()
                caller.emptycache.clear()
                caller.fullcache.clear()
                caller.valuesizecache.clear()
                caller.sizeofcache.clear()
            End If
        End Sub

        Public Shared Sub open(ByVal caller As storoomDistrOper)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.capacitycache.clear()
                caller.valuesizecache.clear()
            End If
        End Sub

        Public Shared Sub seek(ByVal caller As storoomDistrOper, ByVal key As String, ByVal rtn As Boolean)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.seekcache.add(key, rtn)
            End If
        End Sub

        ''' <summary>
        ''' A successful read returns the whole merged value, so its length becomes the cached
        ''' sizeof.
        ''' </summary>
        Public Shared Sub read(ByVal caller As storoomDistrOper, ByVal key As String, ByVal buff As bytes)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.valuecache.add(key, buff)
                caller.sizeofcache.add(key, buff.size)
            End If
        End Sub

        ''' <summary>
        ''' After a delete the key is recorded as absent with size 0. Emptiness and fullness are
        ''' cleared rather than guessed.
        ''' </summary>
        Public Shared Sub delete(ByVal caller As storoomDistrOper, ByVal key As String)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.valuecache.[erase](key)
                caller.seekcache.add(key, False)
                caller.capacitycache.clear()
                caller.emptycache.clear()
                caller.fullcache.clear()
                caller.valuesizecache.clear()
                caller.sizeofcache.add(key, 0)
            End If
        End Sub

        Public Shared Sub full(ByVal caller As storoomDistrOper, ByVal rtn As Boolean)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.fullcache.add("", rtn)
            End If
        End Sub

        Public Shared Sub capacity(ByVal caller As storoomDistrOper, ByVal cap As UInt64)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.capacitycache.add("", cap)
            End If
        End Sub

        Public Shared Sub valuesize(ByVal caller As storoomDistrOper, ByVal sz As UInt64)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.valuesizecache.add("", sz)
            End If
        End Sub

        Public Shared Sub sizeof(ByVal caller As storoomDistrOper, ByVal key As String, ByVal sz As UInt64)
            assert(Not caller Is Nothing, "caller is nothing before do cache cleaning.")
            If caller.enablecache Then
                caller.sizeofcache.add(key, sz)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Base for the per-operation infos. It shadows the inherited distrInfo, takes a pair of the
    ''' real argument and the slice vector, and binds each instance to the slice at its index.
    ''' </summary>
    Protected Shadows MustInherit Class distrInfo(Of argType, returnType)
        Inherits distributeOperation.distrInfo(Of pair(Of argType, vector(Of storageInterface)), returnType)

        Public slice As storageInterface = Nothing

        Public Overrides Function initialInfo(ByVal index As Int32, _
                                              ByVal arg As pair(Of argType, vector(Of storageInterface))) As Boolean
            ' A null pair or slice vector fails initialisation. On success the typed overload
            ' receives arg.first; infos that need the key override it.
            If MyBase.initialInfo(index, arg) AndAlso Not arg Is Nothing AndAlso Not arg.second Is Nothing Then
                slice = arg.second.at(index)
                Return initialInfo(index, arg.first)
            Else
                Return False
            End If
        End Function

        Public Overridable Overloads Function initialInfo(ByVal index As Int32, ByRef arg As argType) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Declines a null slice or one the owner lists as unhealthy. caller is cast to
        ''' storoomDistrOper, so these infos work only under that class.
        ''' </summary>
        Public Overrides Function canwork() As Boolean
            If Not MyBase.canwork() OrElse slice Is Nothing OrElse _
               Not DirectCast(caller, storoomDistrOper).isHealthSlice(slice) Then
                Return False
            Else
                Return True
            End If
        End Function
    End Class

    ''' <summary>
    ''' The boolean infos for retire, empty, close, open and full share one merge rule: the caller's
    ''' value starts True and becomes False when this slice's call returned False.
    ''' </summary>
    Protected Class retireInfo
        Inherits distrInfo(Of Boolean, Boolean)

        Public Overrides Function finishOperation(ByRef rtn As Boolean) As Boolean
            If Not result Then
                rtn = False
            End If
            Return True
        End Function

        Public Overrides Function operationImpl() As Boolean
            Return slice.retire()
        End Function

        Public Shared Function createInfo() As retireInfo
            Return New retireInfo()
        End Function
    End Class

    Protected Class emptyInfo
        Inherits distrInfo(Of Boolean, Boolean)

        Public Overrides Function finishOperation(ByRef rtn As Boolean) As Boolean
            If Not result Then
                rtn = False
            End If
            Return True
        End Function

        Public Overrides Function operationImpl() As Boolean
            Return slice.empty()
        End Function

        Public Shared Function createInfo() As emptyInfo
            Return New emptyInfo()
        End Function
    End Class

    Protected Class closeInfo
        Inherits distrInfo(Of Boolean, Boolean)

        Public Overrides Function finishOperation(ByRef rtn As Boolean) As Boolean
            If Not result Then
                rtn = False
            End If
            Return True
        End Function

        Public Overrides Function operationImpl() As Boolean
            Return slice.close()
        End Function

        Public Shared Function createInfo() As closeInfo
            Return New closeInfo()
        End Function
    End Class

    Protected Class openInfo(Of argType)
        Inherits distrInfo(Of argType, Boolean)

        Public Overrides Function finishOperation(ByRef rtn As Boolean) As Boolean
            If Not result Then
                rtn = False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Warns about each slice that fails to open, then returns the result for the AND merge.
        ''' </summary>
        Public Overrides Function operationImpl() As Boolean
            Dim rtn As Boolean = slice.open()
            If Not rtn Then
                raiseError("cannot open slice.", errorHandle.errorType.warning, ChrW(0), False, 0)
            End If
            Return rtn
        End Function

        Public Shared Function createInfo() As openInfo(Of argType)
            Return New openInfo(Of argType)()
        End Function
    End Class

    Protected Class seekInfo
        Inherits distrInfo(Of String, Boolean)

        Protected Friend key As String = Nothing

        ''' <summary>
        ''' Seek and delete merge the opposite way: a single True from any slice makes the whole
        ''' answer True.
        ''' </summary>
        Public Overrides Function finishOperation(ByRef rtn As Boolean) As Boolean
            If result Then
                rtn = True
            End If
            Return True
        End Function

        ''' <summary>
        ''' Copies the key into this info so operationImpl can pass it to its own slice; readInfo,
        ''' deleteInfo and sizeofInfo do the same.
        ''' </summary>
        Public Overrides Function initialInfo(ByVal index As Int32, ByRef arg As String) As Boolean
            If MyBase.initialInfo(index, arg) Then
                copy(key, arg)
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function operationImpl() As Boolean
            Return slice.seek(key)
        End Function

        Public Shared Function createInfo() As seekInfo
            Return New seekInfo()
        End Function
    End Class

    Protected Class readInfo
        Inherits distrInfo(Of String, bytes)

        Protected Friend key As String = Nothing
        Protected Friend buff As bytes = Nothing

        ''' <summary>
        ''' Appends this slice's bytes to the running result and creates the buffer on the first
        ''' success, so a Nothing result means no slice's read succeeded.
        ''' </summary>
        Public Overrides Function finishOperation(ByRef rtn As bytes) As Boolean
            If result Then
                If rtn Is Nothing Then
                    rtn = New bytes()
                End If
                rtn += buff
            End If
            Return True
        End Function

        Public Overrides Function initialInfo(ByVal index As Int32, ByRef arg As String) As Boolean
            If MyBase.initialInfo(index, arg) Then
                copy(key, arg)
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function operationImpl() As Boolean
            Return slice.read(key, buff)
        End Function

        Public Shared Function createInfo() As readInfo
            Return New readInfo()
        End Function
    End Class

    Protected Class listInfo
        Inherits distrInfo(Of Boolean, vector(Of String))

        Protected Friend list As vector(Of String) = Nothing

        ''' <summary>
        ''' Skips a slice's empty list; push_back with a vector appends its entries to rtn.
        ''' </summary>
        Public Overrides Function finishOperation(ByRef rtn As vector(Of String)) As Boolean
            If result AndAlso list.size() > 0 Then
                assert(rtn.push_back(list), "rtn.push_back return false.")
            End If
            Return True
        End Function

        Public Overrides Function operationImpl() As Boolean
            Return slice.list(list)
        End Function

        Public Shared Function createInfo() As listInfo
            Return New listInfo()
        End Function
    End Class

    Protected Class deleteInfo
        Inherits distrInfo(Of String, Boolean)

        Public key As String = Nothing

        Public Overrides Function finishOperation(ByRef rtn As Boolean) As Boolean
            If result Then
                rtn = True
            End If
            Return True
        End Function

        Public Overrides Function initialInfo(ByVal index As Int32, ByRef arg As String) As Boolean
            If MyBase.initialInfo(index, arg) Then
                copy(key, arg)
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function operationImpl() As Boolean
            Return slice.delete(key)
        End Function

        Public Shared Function createInfo() As deleteInfo
            Return New deleteInfo()
        End Function
    End Class

    Protected Class fullInfo
        Inherits distrInfo(Of Boolean, Boolean)

        Public Overrides Function finishOperation(ByRef rtn As Boolean) As Boolean
            If Not result Then
                rtn = False
            End If
            Return True
        End Function

        Public Overrides Function operationImpl() As Boolean
            Return slice.full()
        End Function

        Public Shared Function createInfo() As fullInfo
            Return New fullInfo()
        End Function
    End Class

    Protected Class capInfo
        Inherits distrInfo(Of Boolean, UInt64)

        Protected slicecap As UInt64

        ''' <summary>
        ''' Adds this slice's capacity to the running total; sizeInfo and sizeofInfo add their
        ''' values in the same way.
        ''' </summary>
        Public Overrides Function finishOperation(ByRef rtn As UInt64) As Boolean
            If result Then
                rtn += slicecap
            End If
            Return True
        End Function

        Public Overrides Function operationImpl() As Boolean
            Return slice.capacity(slicecap)
        End Function

        Public Shared Function createInfo() As capInfo
            Return New capInfo()
        End Function
    End Class

    Protected Class sizeInfo
        Inherits distrInfo(Of Boolean, UInt64)

        Protected slicesize As UInt64

        Public Overrides Function finishOperation(ByRef rtn As UInt64) As Boolean
            If result Then
                rtn += slicesize
            End If
            Return True
        End Function

        Public Overrides Function operationImpl() As Boolean
            Return slice.valuesize(slicesize)
        End Function

        Public Shared Function createInfo() As sizeInfo
            Return New sizeInfo()
        End Function
    End Class

    Protected Class sizeofInfo
        Inherits distrInfo(Of String, UInt64)

        Protected key As String
        Protected size As UInt64

        Public Overrides Function finishOperation(ByRef rtn As UInt64) As Boolean
            If result Then
                rtn += size
            End If
            Return True
        End Function

        Public Overrides Function initialInfo(ByVal index As Int32, ByRef arg As String) As Boolean
            If MyBase.initialInfo(index, arg) Then
                copy(key, arg)
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function operationImpl() As Boolean
            Return slice.sizeof(key, size)
        End Function

        Public Shared Function createInfo() As sizeofInfo
            Return New sizeofInfo()
        End Function
    End Class

End Class
