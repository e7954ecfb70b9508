''' <summary>
''' Defines returnValue codes, where fail, false and failed share one value and success is -1, and
''' maps each code to a short description, with "undefined error" for any other value.
''' </summary>
Public Module _returnValue
    ''' return value type defines
    Public Enum returnValue
        overtime = 0

        fail
        [false] = fail
        failed = fail
        success = -1
    End Enum

    ''' return value type description
    Public Function returnValueDescription(ByVal rtn As returnValue) As String
        Select Case rtn
            Case returnValue.success
                Return "success"
            Case returnValue.fail
                Return "general fail"
            Case returnValue.overtime
                Return "IO/operation overtime"
            Case Else
                Return "undefined error"
        End Select
    End Function
End Module
