' Gives the remote or local endpoint of a TcpClient's socket as text, and returns a fixed marker
' string instead when reading it throws.
Imports System.Net.Sockets

Public Module netutils
    Public Function remoteEndPoint(ByVal tcpclient As TcpClient) As String
        Dim tmp As String = Nothing

        Try
            tmp = tcpclient.Client.RemoteEndPoint.ToString
        Catch
            tmp = "#CANNOT_GET_REMOTE_ENDPOINT#"
        End Try

        Return tmp
    End Function

    Public Function localEndPoint(ByVal tcpclient As TcpClient) As String
        Dim tmp As String = Nothing

        Try
            tmp = tcpclient.Client.LocalEndPoint.ToString
        Catch
            tmp = "#CANNOT_GET_LOCAL_ENDPOINT#"
        End Try

        Return tmp
    End Function
End Module
