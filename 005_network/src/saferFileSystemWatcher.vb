' Watches the file system as FileSystemWatcher does, but a timer periodically re-arms the watcher
' by switching raising off, clearing and restoring Filter, and switching it back on. If re-arming
' throws, the error is reported and failmonitor is raised. Changed, Created, Deleted and Renamed
' are all forwarded as one changes event with no arguments.
imports System.Timers
imports System.IO

''' a safer filesystem watcher. previous versions filesystem watcher have some bugs and cannot
''' be used in some systems. so i wrote one via alternative methods. which consent of
''' watch timer, and fire selfdefined events.
Public Class saferFileSystemWatcher
    Inherits FileSystemWatcher

    ''' <summary>
    ''' Read only when the constructor creates the timer, so setting it later does not change the
    ''' interval.
    ''' </summary>
    Public confirmInterval As Double = 30000 '30 s default
    Public Event failmonitor()
    Public Event changes()

    Protected Friend WithEvents timer As Timers.Timer = Nothing

    Public Sub New()
        MyBase.New()

        ' System.Timers.Timer raises Elapsed on a thread pool thread unless a SynchronizingObject
        ' is set, so the handler can run at the same time as watcher events.
        timer = New Timers.Timer(confirmInterval)
        timer.Start()
    End Sub

    ''' <summary>
    ''' The timer stops with the watcher.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If timer IsNot Nothing Then
            timer.Stop()
            timer.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
    Private Sub timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timer.Elapsed
        ' Nothing is re-armed while raising events is off, so a watcher that was never enabled
        ' stays off.
        If Me.EnableRaisingEvents = True Then
            Try
                Dim oldfilt As String = Nothing

                oldfilt = Me.Filter
                Me.EnableRaisingEvents = False
                ' Setting Filter to empty and back to its old value re-applies the same filter
                ' while raising is off.
                Me.Filter = ""
                Me.Filter = oldfilt
                Me.EnableRaisingEvents = True
            Catch ee As Exception
                _errorHandle.raiseError("cannot monitor filesystem " + Me.Path + filesystem.filesystem.pathSeperator + Me.Filter + ", " + ee.Message + ", raise a failmonitor event.", _
                                        errorHandle.errorType.system, ChrW(0), False, 0)

                RaiseEvent failmonitor()
            End Try
        End If
    End Sub

    Private Sub saferFileSystemWatcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles Me.Changed
        RaiseEvent changes()
    End Sub

    Private Sub saferFileSystemWatcher_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles Me.Created
        RaiseEvent changes()
    End Sub

    Private Sub saferFileSystemWatcher_Deleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles Me.Deleted
        RaiseEvent changes()
    End Sub

    Private Sub saferFileSystemWatcher_Renamed(ByVal sender As Object, ByVal e As System.IO.RenamedEventArgs) Handles Me.Renamed
        RaiseEvent changes()
    End Sub
End Class
