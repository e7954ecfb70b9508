' Reports memory sizes and names for the local machine. computer() creates one Computer object on
' first use and returns it for every later query. computername reads that object's Name, while
' machinename reads Environment.MachineName.
Imports Microsoft.VisualBasic.Devices
Imports errorHandle

Public Module hardware
    ''' <summary>
    ''' Stays Nothing until computer() is first called.
    ''' </summary>
    Friend _computer As Computer = Nothing
    Public Function computer() As Computer
        If _computer Is Nothing Then
            _computer = New Computer()
        End If
        Return _computer
    End Function

    Public Function availablePhysicalMemory() As ULong
        Return computer().Info.AvailablePhysicalMemory()
    End Function

    Public Function availableVirtualMemory() As ULong
        Return computer().Info.AvailableVirtualMemory()
    End Function

    Public Function totalPhysicalMemory() As ULong
        Return computer().Info.TotalPhysicalMemory()
    End Function

    Public Function totalVirtualMemory() As ULong
        Return computer().Info.TotalVirtualMemory()
    End Function

    Public Function computername() As String
        Return computer().Name()
    End Function

    Public Function machinename() As String
        Return Environment.MachineName()
    End Function
End Module
