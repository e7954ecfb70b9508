' Keeps a key-to-slices map so that reads, sizes, seeks, deletes and modifies go only to slices
' recorded as holding a key. start builds the slices, creates the map and fills it by listing
' every slice through a distributed list operation, whose per-slice results listInfo inserts.
' Writes and modifies then record the slice they used, and deletes drop the key. When
' reimportListAfterHealth is on, sliceHealth is registered so that a slice missing from the map
' has its list imported again. Every map access takes a SyncLock on listmap.
Imports std
Imports _clone
Imports _mutex
Imports _debug
Imports _pool
Imports errorHandle
Imports stringUtils
Imports fileio_common
Imports formatbyte_common
Imports storoomc
Imports config_adv
Imports configParser

Public Partial Class nodes_fixpoint
    Inherits storoomDistrOper
    ''' <summary>
    ''' Maps each key to the slices holding it. Insert, remove, seekkey, list and the health scan
    ''' all lock on it.
    ''' </summary>
    Protected listmap As map(Of String, vector(Of storageInterface)) = Nothing
    ''' <summary>
    ''' The caller must already hold the listmap lock. With duplicateCheck on, holders are compared
    ''' by reference, and the slice is appended only when the loop ran to its end. For holders [A,
    ''' B], adding B exits with i = 1, not 2, so nothing is added; adding C ends with i = 2, so C is
    ''' appended; an empty vector gives i = 0 = size. Each append also marks the key as present in
    ''' seekcache.
    ''' </summary>
    Protected Function insertlistmapImpl(ByRef key As String, ByRef slice As storageInterface, Optional ByVal duplicateCheck As Boolean = True) As Boolean
        Dim listvect As vector(Of storageInterface) = Nothing
        Dim i As Integer
        If duplicateCheck Then
            listvect = listmap.data(key)
            For i = 0 To listvect.size() - 1
                If ReferenceEquals(listvect.at(i), slice) Then
                    Exit For
                End If
            Next i
        End If
        ' With duplicateCheck off, listvect stays Nothing, and OrElse keeps it from being read.
        If Not duplicateCheck OrElse i = listvect.size() Then     ' not find any other same slice in listvect.
            assert(listmap.data(key).push_back(slice), "listmap(key).push_back(slice) returns false.")
            seekcache.add(key, True)
        End If
        Return True
    End Function
    Protected Function insertlistmap(ByRef key As String, ByRef slice As storageInterface, Optional ByVal duplicateCheck As Boolean = True) As Boolean
        Dim result As Boolean = True
        SyncLock listmap
            result = insertlistmapImpl(key, slice, duplicateCheck)
        End SyncLock
        Return result
    End Function
    ''' <summary>
    ''' Holds the lock once for the whole batch. Using And rather than AndAlso lets every slice be
    ''' inserted even after a False result.
    ''' </summary>
    Protected Function insertlistmap(ByRef key As String, ByRef slices As vector(Of storageInterface), Optional ByVal duplicateCheck As Boolean = True) As Boolean
        Dim result As Boolean = True, i As Integer
        SyncLock listmap
            For i = 0 To slices.size() - 1
                result = result And insertlistmapImpl(key, slices.at(i), duplicateCheck)
            Next i
        End SyncLock
        Return result
    End Function
    Protected Function insertlistmap(ByRef keys As vector(Of string), ByRef slice As storageInterface, Optional ByVal duplicateCheck As Boolean = True) As Boolean
        Dim result As Boolean = True, i As Integer
        SyncLock listmap
            For i = 0 To keys.size() - 1
                result = result And insertlistmapImpl(keys.at(i), slice, duplicateCheck)
            Next i
        End SyncLock
        Return result
    End Function
    Protected Function removelistmap(ByRef key As String) As Boolean
        SyncLock listmap
            Return listmap.erase(key)
        End SyncLock
    End Function
    ''' <summary>
    ''' Returns Nothing for a key with no entry. Otherwise the result is filled by copy from the
    ''' stored vector while the lock is held, and callers use it after the lock is released.
    ''' </summary>
    Protected Function seekkey(ByRef key As String) As vector(Of storageInterface)
        Dim listbuf As map(Of String, vector(Of storageInterface)).iterator = Nothing
        seekkey = Nothing
        SyncLock listmap
            listbuf = listmap.find(key)
            If listbuf <> listmap.end() Then
                copy(seekkey, (+listbuf).second)
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' Looks for the slice by reference in at most slices.size() &lt;&lt; 4 entries; with 3 slices
    ''' that is 48. A hit exits with i still positive and returns True. A miss, an empty map, or a
    ''' slice that appears only beyond that bound counts as absent. In that case the slice's list is
    ''' fetched again, the capacity cache is cleared, and each listed key is reinserted with the
    ''' duplicate check on, so existing holders are not doubled.
    ''' </summary>
    Protected Function sliceHealth(ByRef slice As storageInterface) As Boolean
        Dim listbuf As map(Of String, vector(Of storageInterface)).iterator = Nothing, i As Long
        ' The scan holds the listmap lock that writers take.
        SyncLock listmap
            listbuf = listmap.begin()
            i = slices.size() << 4
            While i > 0 AndAlso listbuf <> listmap.end()
                Dim j As Long
                For j = 0 To (+listbuf).second.size() - 1
                    If ReferenceEquals((+listbuf).second.at(j), slice) Then
                        Exit While
                    End If
                Next j
                listbuf = listbuf + 1
                i -= 1
            End While
        End SyncLock
        If i = 0 OrElse listbuf = listmap.end() Then
            raiseError("caught the healthStatus changed to health, will import its list again. address " + stornodehost(slice) + ", port " + stornodeportStr(slice), errorType.information, ChrW(0), False, 0)
            ' seems the slice is health again, have to reimport its list. or may get wrong value endwith.
            Dim listvect As vector(Of String) = Nothing
            ' A failed list leaves the map unchanged and returns False.
            If slice IsNot Nothing AndAlso slice.list(listvect) Then
                capacitycache.clear()
                emptycache.add("", False)
                Return insertlistmap(listvect, slice, True)
            Else
                raiseError("cannot list from slice, address " + stornodehost(slice) + ", port " + stornodeportStr(slice), errorType.warning, ChrW(0), False, 0)
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Order matters here. nodesStart must fill slices before listImpl lists them, and listmap must
    ''' exist first because listInfo.finishOperation locks it through insertlistmap.
    ''' </summary>
    Public Overrides Sub start()
        common.nodesStart(Me)
        listmap = New map(Of String, vector(Of storageInterface))
        listImpl()
        If config.parameter(Of Boolean)(configNaming.storoom.name, configNaming.storoom.reimportListAfterHealth, configNaming.storoom.defaultValue.reimportListAfterHealth) Then
            sliceHealthHandle = AddressOf sliceHealth
        End If
        MyBase.start()
    End Sub
    ''' <summary>
    ''' Clearing the reference makes a second close skip the Abort. close always reports True.
    ''' </summary>
    Public Overrides function close() As Boolean
        If slicesCleanerThread IsNot Nothing Then
            slicesCleanerThread.Abort()
            slicesCleanerThread = Nothing
        End If
        Return True
    End Function
    ''' <summary>
    ''' Slices already holding the key are tried first, in order, skipping full and unhealthy ones,
    ''' so an existing key stays where it is. Otherwise the base write picks a slice through the
    ''' ByRef slice, and that slice is then recorded.
    ''' </summary>
    Protected Overloads Overrides Function write(ByVal key As String, ByVal buff As bytes, ByRef slice As storageInterface) As Boolean
        Dim listvect As vector(Of storageInterface) = Nothing
        ' should check the duplicate value before write. so that write would success everytime you call write. no retry needed.
        listvect = seekkey(key)
        If listvect IsNot Nothing Then
            Dim ii As Integer
            For ii = 0 To listvect.size() - 1
                slice = listvect.at(ii)
                If slice IsNot Nothing AndAlso isHealthSlice(slice) AndAlso Not slice.full() Then
                    If slice.write(key, buff) Then
                        cacheUpdater.write(Me, key, buff)
                        Return True ' every time we add a new key, write function will write to the first node in vector<storageInterface>. cache doesn't store the full node.
                    End If
                End If
            Next ii
        End If
        ' Reached when the key has no recorded holder, or when every holder is unhealthy, full or
        ' refused the write. The base write fills slice with the slice it wrote to, and the
        ' duplicate check keeps that slice from being recorded twice.
        If MyBase.write(key, buff, slice) Then      ' cache will store the head node.
            Return insertlistmap(key, slice, True)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Deletes from every recorded holder, then drops the entry. A failed entry removal is only
    ''' reported and still returns True. An unknown key returns False without contacting any slice.
    ''' </summary>
    Public Overrides Function delete(ByVal key As String) As Boolean
        Dim listvect As vector(Of storageInterface) = Nothing
        listvect = seekkey(key)
        If listvect IsNot Nothing Then
            If delete(key, listvect) Then
                If Not removelistmap(key) Then
                    raiseError("cannot remove listmap relation, key " + key, errorType.interaption, ChrW(0), False, 0)
                End If
                Return True
            Else
                Return False
            End If
        End If
        Return False            ' the key already been thrown away.
    End Function
    ''' <summary>
    ''' The map is cleared only after the base retire succeeds; otherwise it is left untouched.
    ''' </summary>
    Public Overrides Function retire() As Boolean
        If MyBase.retire() Then
            SyncLock listmap
                listmap.clear()
            End SyncLock
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Runs the list operation over all slices with listInfo as the per-slice state. Keys reach the
    ''' map through listInfo.finishOperation, not through this method's result.
    ''' </summary>
    Private Function listImpl() As Boolean
        Dim result As Boolean = False
        Dim work As vector(Of string) = Nothing
        If Not distrOperation(Of listInfo, Boolean, vector(Of string))(result, work, _
                                                                       AddressOf listInfo.createInfo, _
                                                                       slices, -1) Then
            raiseError("cannot finish distrOperation when listImpl", errorType.warning, ChrW(0), False, 0)
            Return False
        End If
        raiseError("finish import list from stornodes.", errorType.information, ChrW(0), False, 0)
        Return True
    End Function
    ''' <summary>
    ''' Answers from the map alone, not from the slices. An existing l is cleared and reused, a
    ''' Nothing l is replaced, and each key with an entry is added while the lock is held.
    ''' </summary>
    Public Overrides Function list(byref l as vector(of string)) As Boolean
        If l Is Nothing Then
            l = New vector(Of string)
        Else
            l.clear()
        End If
        Dim work As map(of String, vector(Of storageInterface)).iterator = Nothing
        SyncLock listmap
            work = listmap.begin()
            While work <> listmap.end()
                assert(l.push_back((+work).first), "l.push_back(work.key) returns false.")
                work = work + 1
            End While
        End SyncLock
        Return True
    End Function
    ''' <summary>
    ''' Only recorded holders are passed to the base read, so a key with no entry returns False.
    ''' </summary>
    Public Overrides Function read(ByVal key As String, byref buff As bytes) As boolean
        Dim listvect As vector(Of storageInterface) = Nothing
        listvect = seekkey(key)
        If listvect IsNot Nothing Then
            Return read(key, buff, listvect)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Answered from the map only. A key whose entry exists but has no holders returns False.
    ''' </summary>
    Public Overrides Function seek(ByVal key As String) As Boolean
        Dim listvect As vector(Of storageInterface) = Nothing
        listvect = seekkey(key)
        If listvect IsNot Nothing AndAlso listvect.size() > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The key's signing picks a per-key mutex, as in the base modify.
    ''' </summary>
    Public Overrides Function modify(ByVal key As String, ByVal buff As bytes) As Boolean
        ' Keys whose signing leaves the same remainder share one mutex, so their modifies run one
        ' at a time.
        assert(modifying.data(CUInt(signing(key) Mod maxModifyingMutexCount)).WaitOne(), "cannot lock mutex to modify key " + key)
        Dim modifySlice As storageInterface
        modifySlice = Nothing
        Dim listvect As vector(Of storageInterface) = Nothing
        listvect = seekkey(key)
        Dim result As Boolean = False
        ' With no recorded holder, this class's write picks and records a slice. Otherwise the
        ' base modify works on the holders and reports the slice it used in modifySlice.
        If listvect Is Nothing Then
            result = write(key, buff, modifySlice)
        Else
            result = modify(key, buff, modifySlice, listvect)
        End If
        If result Then
            ' Recording again after a write adds nothing, because the duplicate check finds the
            ' slice already present.
            If Not insertlistmap(key, modifySlice, True) Then
                raiseError("cannot insert listmap relation, may cause data lost. key " + key, errorType.interaption, ChrW(0), False, 0)
            End If
        End If
        modifying.data(CUInt(signing(key) Mod maxModifyingMutexCount)).ReleaseMutex()
        Return result
    End Function
    Public Overrides Function sizeof(ByVal key As String, ByRef size As ULong) As boolean
        Dim listvect As vector(Of storageInterface) = Nothing
        listvect = seekkey(key)
        If listvect IsNot Nothing Then
            Return sizeof(key, size, listvect)
        End If
        Return False
    End Function
End Class
