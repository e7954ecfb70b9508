' Wraps TcpListener so that its protected Active state can be read through a public Active
' function; the port-only constructor listens on IPAddress.Any.
Option Explicit
Option Strict

Imports System.Net
Imports System.Net.Sockets

Public Class tcpListener2
    Inherits TcpListener
    Public Sub New(ByVal localEP As System.Net.IPEndPoint)
        MyBase.New(localEP)
    End Sub

    Public Sub New(ByVal port As Int32)
        MyBase.New(System.Net.IPAddress.Any, port)
    End Sub

    Public Sub New(ByVal localaddr As System.Net.IPAddress, ByVal port As Int32)
        MyBase.New(localaddr, port)
    End Sub

    Public Function Active() As Boolean
        Return MyBase.Active
    End Function
End Class
