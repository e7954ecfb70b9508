' Stand-in for kernel32's SetConsoleCtrlHandler and GetShortPathName, which Mono on Linux does not
' have. Ctrl+C comes from Console.CancelKeyPress, SIGTERM from Mono.Unix.UnixSignal; a short path
' is the path itself.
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
        AddHandler Console.CancelKeyPress,
            Sub(sender As Object, e As ConsoleCancelEventArgs) e.Cancel = handler(CTRL_C_EVENT)
        Dim term As New UnixSignal(Signum.SIGTERM)
        Dim t As New Thread(Sub()
                                While term.WaitOne()
                                    term.Reset()
                                    handler(CTRL_CLOSE_EVENT)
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
