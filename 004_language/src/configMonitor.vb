' Keeps a configParser loaded from one file and reloads it whenever that file changes on disk,
' using a saferFileSystemWatcher pointed at the file. open resolves the name to an absolute path,
' loads it through the base class, throws away any earlier watcher and starts a new one on the
' file's folder. The Changed, Deleted and failmonitor handlers take one shared mutex. They then
' reload or close the parser and raise ConfigChanged or ConfigfileDeleted to the user. While those
' events run, refreshing() returns True.
Imports System.IO
Imports System.Threading
Imports System.Security.Permissions

Public Class configMonitor
    Inherits configParser

    ''' <summary>
    ''' When False, the handlers still reload or close the parser but raise no events.
    ''' </summary>
    Public enableRaisingEvents As Boolean = True
    ''' <summary>
    ''' When True, a deleted file also empties the loaded data and stops monitoring.
    ''' </summary>
    Public closeWhenConfigDeleted As Boolean = False

    'onchange event. to user.
    Public Delegate Sub ConfigChangedEventHandler()
    Public Event ConfigChanged As ConfigChangedEventHandler
    Public Delegate Sub ConfigfileDeletedEventHandler()
    Public Event ConfigfileDeleted As ConfigfileDeletedEventHandler
    '=======================================

    Protected Friend configfile As String = Nothing
    Protected Friend WithEvents monitor As saferFileSystemWatcher = Nothing

    Public Function configRefreshing() As Boolean
        Return _configRefreshing
    End Function
    Public Function refreshing() As Boolean
        Return configRefreshing()
    End Function
    ''' <summary>
    ''' Set only for the length of a RaiseEvent inside a handler, so code run from ConfigChanged or
    ''' ConfigfileDeleted can tell a reload apart from a normal call.
    ''' </summary>
    Protected Friend _configRefreshing As Boolean = False
    Protected mutex As Mutex = Nothing

    <PermissionSetAttribute(SecurityAction.Demand, Name:="FullTrust")> _
    Public Overrides Function open(ByVal filename As String) As Boolean
        ' MyBase.open calls the overridable close() first, and here close() disposes the watcher;
        ' after a failed open the file is therefore no longer watched.
        If MyBase.open(filename) Then
            If Not IO.Path.IsPathRooted(filename) Then
                configfile = IO.Path.Combine(Environment.CurrentDirectory, filename)
            Else
                configfile = filename
            End If
            If Not monitor Is Nothing Then
                monitor.Dispose()
                monitor = Nothing
            End If
            monitor = New saferFileSystemWatcher
            ' Keeps the directory with its trailing separator: for "C:\app\conf.ini" the name
            ' "conf.ini" has 8 characters, so the first 7, "C:\app\", remain.
            monitor.Path = strleft(configfile, strlen(configfile) - strlen(System.IO.Path.GetFileName(configfile)))
            monitor.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.LastWrite
            Try
                monitor.Filter = System.IO.Path.GetFileName(configfile)
                monitor.EnableRaisingEvents = True
            Catch
                ' Setting the filter or enabling events can throw; this turns that into a warning
                ' plus a deleted event instead of failing open.
                monitor_failmonitor()
            End Try
            Return True
        Else
            Return False
        End If
    End Function
    Public Overrides Sub close()
        If Not monitor Is Nothing Then
            monitor.EnableRaisingEvents = False
            monitor.Dispose()
            monitor = Nothing
        End If
        MyBase.close()
    End Sub

    'fire events
    Private Sub monitor_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles monitor.Changed
        assert(mutex.WaitOne, "cannot wait mutex when catch file changed")
        ' The mutex is released even when the reload or a handler throws.
        Try
            ' Pauses before reopening. open runs close(), so the watcher that raised this event is
            ' replaced by a new one.
            sleep(1000)
            assert(open(configfile), "failed to re-open configfile " & configfile)
            If enableRaisingEvents Then
                _configRefreshing = True
                RaiseEvent ConfigChanged()
                _configRefreshing = False
            End If
        Finally
            mutex.ReleaseMutex()
        End Try
    End Sub
    Private Sub monitor_Deleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles monitor.Deleted
        assert(mutex.WaitOne, "cannot wait mutex when catch file deleted")
        Try
            ' close() empties data and environments and disposes the watcher, so no more change
            ' events arrive until open is called again.
            If closeWhenConfigDeleted Then
                close()
            End If
            If enableRaisingEvents Then
                _configRefreshing = True
                RaiseEvent ConfigfileDeleted()
                _configRefreshing = False
            End If
        Finally
            mutex.ReleaseMutex()
        End Try
    End Sub
    Private Sub monitor_failmonitor() Handles monitor.failmonitor
        raiseError("cannot monitor config file, raise a deleted event if enabled.", errorHandle.errorType.warning, Chr(0), False, 0)
        ' Only raising the event happens under the mutex; the warning above is reported without
        ' it.
        If enableRaisingEvents Then
            assert(mutex.WaitOne, "cannot wait mutex when catch file deleted")
            Try
                _configRefreshing = True
                RaiseEvent ConfigfileDeleted()
                _configRefreshing = False
            Finally
                mutex.ReleaseMutex()
            End Try
        End If
    End Sub


    Sub New()
        MyBase.New()
        ' Created here so it exists before any watcher event can call a handler.
        mutex = New Mutex
    End Sub
End Class
