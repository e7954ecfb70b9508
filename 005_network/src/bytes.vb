' Specializes memblock for Byte and passes each constructor straight to the base, so a bytes can
' be built empty, from another bytes, from an array or from a range of one.
Option Explicit On
Option Strict On

Public Class bytes
    Inherits memblock(Of Byte)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal value As bytes)
        MyBase.New(value)
    End Sub

    Public Sub New(ByVal value() As Byte)
        MyBase.New(value)
    End Sub

    Public Sub New(ByVal value() As Byte, ByVal index As Integer, ByVal length As Integer)
        MyBase.New(value, index, length)
    End Sub

    ''' <summary>
    ''' Overriding the clone hook keeps the result typed as bytes instead of the base memblock.
    ''' </summary>
    Protected Friend Overrides Function CloneImpl() As Object
        Return New bytes(Me)
    End Function
End Class
