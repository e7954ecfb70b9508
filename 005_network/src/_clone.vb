''' clone util functions
Public Module _clone
    ''' <summary>
    ''' Plain assignment; for a reference type dest and src end up referring to the same object.
    ''' </summary>
    Public Sub copyNoneClone(Of valueT)(ByRef dest As valueT, ByVal src As valueT)
        dest = src
    End Sub

    ''' <summary>
    ''' The runtime type of src must implement ICloneable. Errors are skipped by On Error Resume
    ''' Next, and the assert reports a Nothing result.
    ''' </summary>
    Public Sub copyClone(Of valueT)(ByRef dest As valueT, ByVal src As valueT)
        On Error Resume Next
        dest = CType(CType(src, ICloneable).Clone(), valueT)
        _debug.assert(Not dest Is Nothing, "clone copy failed, memory limited?")
    End Sub

    ''' <summary>
    ''' Checks a fresh instance from alloc, so the answer is False when alloc returns Nothing.
    ''' </summary>
    Public Function isCloneable(Of valueT)() As Boolean
        Dim instance As valueT = alloc(Of valueT)()
        Return isCloneable(Of valueT)(instance)
    End Function

    ''' <summary>
    ''' Uses the object's runtime type, not T, and matches the interface name ignoring case; Nothing
    ''' gives False.
    ''' </summary>
    Public Function containsInterface(Of T)(ByVal this As T, ByVal interfaceName As String) As Boolean
        If Not this Is Nothing Then
            Dim found As Type = this.GetType().GetInterface(interfaceName, True)
            Return Not found Is Nothing
        Else
            Return False
        End If
    End Function

    Public Function isCloneable(Of valueT)(ByVal this As valueT) As Boolean
        Return containsInterface(Of valueT)(this, "ICloneable")
    End Function

    Public Function isComparable(Of T)(ByVal this As T) As Boolean
        Return containsInterface(Of T)(this, "IComparable")
    End Function

    ''' <summary>
    ''' Chosen by the runtime type of src, e.g. a memblock gets a new copy through Clone while an
    ''' Int32 is assigned.
    ''' </summary>
    Public Sub copy(Of valueT)(ByRef dest As valueT, ByVal src As valueT)
        If isCloneable(Of valueT)(src) Then
            copyClone(Of valueT)(dest, src)
        Else
            copyNoneClone(Of valueT)(dest, src)
        End If
    End Sub
End Module
