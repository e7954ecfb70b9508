' Per-slice state for the list import in nodes_fixpoint. It works only when an owning caller is
' set. After a successful list, it adds each returned key for that slice to the owner's map, with
' the duplicate check off.
Imports std
Imports _date
Imports _pool
Imports _timer
Imports _debug
Imports errorHandle
Imports storoomc

Partial Public Class nodes_fixpoint
    Protected Class listInfo
        Inherits storoomDistrOper.listInfo
        Public Overrides Function canwork() As Boolean
            Return MyBase.canwork() AndAlso Not caller Is Nothing
        End Function
        Public Overrides Function finishOperation(ByRef rtn As vector(Of String)) As Boolean
            If result Then
                If Not DirectCast(caller, nodes_fixpoint).insertlistmap(list, slice, False) Then
                    raiseError("cannot insert listmap relation.", errorType.interaption, ChrW(0), False, 0)
                End If
            End If
            ' Returns True even when the insert fails; the failure is only reported.
            Return True
        End Function
        Public Shared Function createInfo() As listInfo
            Return New listInfo
        End Function
    End Class
End Class
