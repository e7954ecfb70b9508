''' pointer class
Public Class pointer(Of T)
    Implements ICloneable, IComparable

    ''' <summary>
    ''' The single target this pointer refers to; copies, clones and conversions share it rather
    ''' than copying it.
    ''' </summary>
    Protected p As T = Nothing

    Public Sub clear()
        p = Nothing
    End Sub

    Public Sub New()
        clear()
    End Sub

    Public Sub New(ByVal i As T)
        p = i
    End Sub

    ''' <summary>
    ''' Copies the other pointer's target, so the new pointer refers to the same object, not to the
    ''' other pointer.
    ''' </summary>
    Public Sub New(ByVal i As pointer(Of T))
        If i Is Nothing = False Then
            p = i.p
        Else
            p = Nothing
        End If
    End Sub

    Public Shared Widening Operator CType(ByVal i As T) As pointer(Of T)
        Return New pointer(Of T)(i)
    End Operator

    ''' <summary>
    ''' A Nothing pointer converts to the default of T instead of throwing.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal i As pointer(Of T)) As T
        If i Is Nothing Then
            Return Nothing
        End If

        Return i.p
    End Operator

    ''' <summary>
    ''' Follows instance() late-bound, jumps times, starting from the pointer itself, so p ^ 2
    ''' yields p.p.p and p ^ 0 yields p. A fractional count rounds up, e.g. 1.5 makes two jumps.
    ''' An error stops early and returns the last object reached.
    ''' </summary>
    Public Shared Operator ^(ByVal p As pointer(Of T), ByVal jumps As Decimal) As Object
        On Error GoTo ext
        Dim instance As Object = p
        While jumps > 0D
            instance = instance.instance()
            jumps -= 1D
        End While
ext:
        Return instance
    End Operator

    Public Shared Operator +(ByVal p As pointer(Of T)) As T
        Return p.p
    End Operator

    Public Shared Operator <>(ByVal this As pointer(Of T), ByVal that As pointer(Of T)) As Boolean
        Return Not (this = that)
    End Operator

    Public Shared Operator =(ByVal this As pointer(Of T), ByVal that As pointer(Of T)) As Boolean
        ' Compares the targets by reference identity, not the pointer objects, so two pointers to
        ' one object are equal.
        Return Object.ReferenceEquals(this.p, that.p)
    End Operator

    Public Function instance() As T
        Return p
    End Function

    ''' <summary>
    ''' Overridable so Clone in a derived class produces that derived type.
    ''' </summary>
    Protected Overridable Function generateInstance() As pointer(Of T)
        Return New pointer(Of T)
    End Function

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim pclone As pointer(Of T) = Nothing

        pclone = generateInstance()
        pclone.p = p

        Return pclone
    End Function

    Public Function compareTo(ByVal obj As Object) As Int32 Implements IComparable.CompareTo
        ' Compares targets through IComparable, so obj must be a pointer(Of T) and the target must
        ' be comparable.
        Return convertor.convertor.cast(Of IComparable)(p, True).CompareTo(convertor.convertor.cast(Of IComparable)(convertor.convertor.cast(Of pointer(Of T))(obj, True).p, True))
    End Function

    Public Overrides Function GetHashCode() As Int32
        Return p.GetHashCode
    End Function
End Class
