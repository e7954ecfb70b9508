' Builds the storage-node slices of a distributed storage manager from the storoom configuration
' section, and offers helpers that read a slice's host and port. nodesStart replaces the manager's
' slice vector. For each name in the comma-separated machinelist, it reads that machine's address,
' port and talk count from keys formed by appending the name, and it skips any address and port
' pair it has already added. Hold time, live time, the cache switch and the distributed-operation
' hold time come from single section-wide keys.
Imports System
Imports std
Imports config_common
Imports configLoader
Imports configParser
Imports errorHandle
Imports _debug
Imports convertor
Imports stringUtils
Imports storoomc

Public Module common
    Sub nodesStart(ByRef slicesmgr As storoomDistrOper)
        slicesmgr.slices = New vector(Of storageInterface)
        Dim i As Integer
        Dim hosts As String = Nothing
        hosts = config.parameter(Of String)(configNaming.storoom.name, configNaming.storoom.machinelist, configNaming.storoom.defaultValue.machinelist)
        Dim hostlist As vector(Of String) = Nothing
        strsepar(hosts, ",", hostlist, True)
        For i = 0 To hostlist.size() - 1
            Dim address As String = Nothing
            Dim portnumber As Integer
            Dim j As Integer
            ' Example: machinelist "a,b" makes the second pass read machineaddress_b and
            ' machineport_b. A missing key falls back to localhost and 42331.
            address = config.parameter(Of String)(configNaming.storoom.name, configNaming.storoom.machineaddress + hostlist.at(i), configNaming.storoom.defaultValue.machineaddress)
            portnumber = config.parameter(Of Integer)(configNaming.storoom.name, configNaming.storoom.machineport + hostlist.at(i), configNaming.storoom.defaultValue.machineport)
            For j = 0 To slicesmgr.slices.size() - 1
                Dim checknode As stornode = Nothing
                checknode = trans(Of stornode)(slicesmgr.slices.at(j), True)
                If strsame(checknode.host, address, False) AndAlso checknode.port = portnumber Then
                    Exit For
                End If
            Next
            ' The inner loop runs to its end only when no existing slice has this address and
            ' port, which leaves j equal to the slice count. With no slices yet, j starts at 0 and
            ' already equals the count.
            If j < slicesmgr.slices.size() Then
                raiseError("found a duplicate machine in machinelist, address " + address + ", port " + Convert.ToString(portnumber), errorType.critical, ChrW(0), False, 0)
            Else
                Dim node As New stornode(address, portnumber)
                node.maxTalkCount = config.parameter(Of Integer)(configNaming.storoom.name, configNaming.storoom.machineTalkCount + hostlist.at(i), configNaming.storoom.defaultValue.machineTalkCount)
                ' Hold and live times are read without the machine suffix, so every node gets the
                ' same values.
                node.holdTime = config.parameter(Of Long)(configNaming.storoom.name, configNaming.storoom.talkHoldtime, configNaming.storoom.defaultValue.talkHoldtime)
                node.liveTime = config.parameter(Of Long)(configNaming.storoom.name, configNaming.storoom.talkLivetime, configNaming.storoom.defaultValue.talkLivetime)
                assert(slicesmgr.slices.push_back(node), "slices.push_back(node) returns false.")
            End If
        Next

        slicesmgr.enablecache = config.parameter(Of Boolean)(configNaming.storoom.name, configNaming.storoom.enablecache, configNaming.storoom.defaultValue.enablecache)
        slicesmgr.distributeOperationHoldtime = config.parameter(Of Long)(configNaming.storoom.name, configNaming.storoom.distributeOperationHoldtime, configNaming.storoom.defaultValue.distributeOperationHoldtime)
        raiseError("finish nodesStart, done initial all the slices.", errorType.information, ChrW(0), False, 0)
    End Sub
    ''' <summary>
    ''' DirectCast raises InvalidCastException if the slice is any other storageInterface
    ''' implementation.
    ''' </summary>
    Function stornodehost(ByRef slice As storageInterface) As String
        Dim node As stornode = DirectCast(slice, stornode)
        Return node.host
    End Function
    Function stornodeport(ByRef slice As storageInterface) As Integer
        Dim node As stornode = DirectCast(slice, stornode)
        Return node.port
    End Function
    Function stornodeportStr(ByRef slice As storageInterface) As String
        Return Convert.ToString(stornodeport(slice))
    End Function
End Module
