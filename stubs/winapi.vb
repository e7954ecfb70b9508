' Stand-in for kernel32's SetConsoleCtrlHandler and GetShortPathName, which Mono on Linux does not
' have. Ctrl+C (SIGINT) and SIGTERM come from Mono.Unix.UnixSignal, with or without a terminal; a
' short path is the path itself.
Imports System.Text
Imports System.Threading
Imports Mono.Unix
Imports Mono.Unix.Native

Public Class winapi
    Public Delegate Function ConsoleCtrlDelegate(ByVal dwCtrlType As Integer) As Boolean

    Private Const CTRL_C_EVENT As Integer = 0
    Private Const CTRL_CLOSE_EVENT As Integer = 2

    Public Shared Function SetConsoleCtrlHandler(ByVal handler As ConsoleCtrlDelegate, ByVal add As Boolean) As Boolean
        If handler Is Nothing OrElse Not add Then
            Return False
        End If
        Dim signals() As UnixSignal = {New UnixSignal(Signum.SIGINT), New UnixSignal(Signum.SIGTERM)}
        Dim t As New Thread(Sub()
                                While True
                                    Dim i As Integer = UnixSignal.WaitAny(signals)
                                    signals(i).Reset()
                                    If i = 0 Then
                                        handler(CTRL_C_EVENT)
                                    Else
                                        handler(CTRL_CLOSE_EVENT)
                                    End If
                                End While
                            End Sub)
        t.IsBackground = True
        t.Start()
        Return True
    End Function

    Public Shared Function GetShortPathName(ByVal longPath As String, ByVal shortPath As StringBuilder, ByVal bufferSize As Integer) As Integer
        shortPath.Clear()
        shortPath.Append(longPath)
        Return shortPath.Length
    End Function
End Class
