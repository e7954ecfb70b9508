' Keeps a pool of file paths gathered from one or more directory and filter selectors, and hands
' out a random path that still exists. `initial` resets the pool and selector lists, makes the
' timer and sets the refresh interval, which also starts the timer; it then calls `add`. `add`
' records a selector and scans it at once through `addImpl`. On each timer tick `_timer_Elapsed`
' scans every recorded selector again from the timer's own thread, adding only paths not yet in
' the pool. `get` and `addImpl` both lock the `_files` vector, and `Dispose` stops the timer so
' the rescans end.
Imports std

Public Class randomfile
    Implements ICloneable, IDisposable

    ''' <summary>
    ''' One scan request, stored so that each timer tick can repeat the exact same directory,
    ''' pattern and depth.
    ''' </summary>
    Public Class selector
        Public dir As String = ""
        Public filter As String = ""
        Public includeSubFolders As Boolean = False

        Public Sub New()
        End Sub

        Public Sub New(ByVal idir As String, ByVal ifilter As String, ByVal iIncludeSubFolders As Boolean)
            _clone.copy(Of String)(dir, idir)
            _clone.copy(Of String)(filter, ifilter)
            _clone.copy(Of Boolean)(includeSubFolders, iIncludeSubFolders)
        End Sub
    End Class


    ''' <summary>
    ''' 1800000 = 30 minutes × 60 seconds × 1000 ms.
    ''' </summary>
    Public Const defaultRefreshMS As Int64 = 1800000 ''default 1800000 ms ( 30 min )
    Protected _refreshMS As Int64 = defaultRefreshMS
    Protected _files As vector(Of String) = Nothing
    Protected _selectors As vector(Of selector) = Nothing
    Protected WithEvents _timer As Timers.Timer = Nothing

    ''' <summary>
    ''' Reuses existing vectors by clearing them, so calling this again drops earlier selectors and
    ''' files, while the timer object is created only once. The filter is ByRef but is only read.
    ''' </summary>
    Public Function initial(ByVal dir As String, ByRef filter As String, ByVal includeSubFolders As Boolean) As Boolean

        If _files Is Nothing Then
            _files = New vector(Of String)
        Else
            _files.clear()
        End If

        If _selectors Is Nothing Then
            _selectors = New vector(Of selector)
        Else
            _selectors.clear()
        End If


        If _timer Is Nothing Then _timer = New Timers.Timer

        ' This goes through the property rather than the field, because the setter is what assigns
        ' `Timer.Interval` and starts the timer.
        refreshMS = defaultRefreshMS

        Return add(dir, filter, includeSubFolders)

    End Function

    ''' <summary>
    ''' Returns False only when `GetFiles` throws, for example on a missing directory or an invalid
    ''' pattern. It returns True when nothing matches, so an empty result counts as success. Each
    ''' found path is checked against the pool with a linear find, so merging n paths into a pool of
    ''' m costs about n×m comparisons.
    ''' </summary>
    Protected Function addImpl(ByVal dir As String, ByVal filter As String, ByVal includeSubFolders As Boolean) As Boolean
        Dim list() As String = Nothing

        Try
            ' `ifoper` picks `AllDirectories` when `includeSubFolders` is True, and
            ' `TopDirectoryOnly` otherwise.
            list = IO.Directory.GetFiles(dir, filter, ifoper(Of IO.SearchOption)(includeSubFolders, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly))
        Catch ex As System.Exception
            _errorHandle.raiseError("cannot get filelist, dir " & dir & ", filter " & filter)
            Return False
        End Try

        If list.Length > 0 Then  ''if no files in this dir, just return null
            ' The list is changed and read under its own lock, as the timer rescans on another
            ' thread.
            SyncLock files()
                For i As Integer = 0 To list.Length - 1
                    If files().find(list(i)) = -1 Then
                        files().push_back(list(i))  ''检查一下，首先不要重复添加文件！！！
                    End If
                Next
            End SyncLock
        End If

        Return True
    End Function

    Public Function add(ByVal selector As selector) As Boolean
        Return add(selector.dir, selector.filter, selector.includeSubFolders)
    End Function

    ''' <summary>
    ''' The directory goes through `file_directory.fullpath` first, and that converted value is used
    ''' for both the stored selector and the scan. The selector is pushed before the scan runs, so a
    ''' failing selector stays recorded and is retried on every tick.
    ''' </summary>
    Public Function add(ByVal dir As String, ByVal filter As String, ByVal includeSubFolders As Boolean) As Boolean
        dir = file_directory.fullpath(dir)
        selectors().push_back(New selector(dir, filter, includeSubFolders))
        Return addImpl(dir, filter, includeSubFolders)
    End Function


    Public Sub New()
        ' Sets up with the current directory and a fixed pattern. That selector stays in the list
        ' and is rescanned on every tick, like any added one.
        _debug.assert(initial(".", "thisfilecannotbeexisting.thissuffixcannotbeexisting", True), "cannot initialize randomfile.")
    End Sub

    Public Sub New(ByVal dir As String, ByVal filter As String, ByVal includeSubFolders As Boolean)
        ' A failed first scan is reported as a notice rather than thrown. The instance stays
        ' usable with an empty pool and a running timer.
        If initial(dir, filter, includeSubFolders) = False Then _errorHandle.raiseError("cannot initialize randomfile, dir " & dir & ", filter " & filter, errorHandle.errorType.notice)
    End Sub

    ''' <summary>
    ''' Built on the default constructor, so the returned object holds that constructor's selector
    ''' plus the given one. On a failed scan the caller gets Nothing.
    ''' </summary>
    Public Shared Function create(ByVal dir As String, ByVal filter As String, ByVal includeSubFolders As Boolean) As randomfile
        Dim f As randomfile = Nothing
        f = New randomfile
        If f.add(dir, filter, includeSubFolders) Then
            Return f
        Else
            ' The dropped instance stops its timer, which would otherwise keep rescanning.
            f.Dispose()
            Return Nothing
        End If
    End Function


    Public Shared Sub unittest()
        Dim f As randomfile = Nothing

        f = New randomfile

        For i As Int64 = 0 To f.files().size - 1
            Console.WriteLine(f.files().at(i))
        Next

    End Sub

    ''' <summary>
    ''' The copy gets its own timer and only the default selector. The source's selectors are not
    ''' copied, so later ticks on the copy rescan only the default one.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim o As randomfile = Nothing
        o = New randomfile
        _clone.copy(Of vector(Of String))(o._files, _files)

        Return o

    End Function

    ''' <summary>
    ''' Draws an index with `rnd` from 0 up to the current size. If that path no longer exists on
    ''' disk, it is erased and a new index is drawn from the smaller pool. Example: with 3 entries
    ''' and the picked one deleted, the next draw is over 2 entries. Returns Nothing when the pool
    ''' is or becomes empty.
    ''' </summary>
    Public Function [get]() As String
        Dim index As Int64

        SyncLock files()
            If files().size = 0 Then Return Nothing

            index = CLng(rnd(0, files().size, True))
            While files().size > 0 AndAlso IO.File.Exists(files().at(index)) = False
                files().erase(index)
                index = CLng(rnd(0, files().size, True))
            End While

            If files().size > 0 Then Return files().at(index)
        End SyncLock

        Return Nothing
    End Function


    ''' <summary>
    ''' The assert holds only after `initial` has run, which both constructors do.
    ''' </summary>
    Public Function files() As vector(Of String)
        _debug.assert(_files IsNot Nothing, "_files is nothing before calling files() function.")

        Return _files
    End Function


    ''' <summary>
    ''' Stops the rescans; a running timer otherwise keeps a dropped instance alive.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        timer().Stop()
        timer().Dispose()
    End Sub


    Public Function selectors() As vector(Of selector)
        _debug.assert(_selectors IsNot Nothing, "_selectors is nothing before calling selectors() function.")

        Return _selectors
    End Function


    Public Function timer() As Timers.Timer
        _debug.assert(_timer IsNot Nothing, "_timer is nothing before calling timer() function.")

        Return _timer
    End Function



    ''' <summary>
    ''' Runs on a thread-pool thread chosen by `Timers.Timer`, so it can run alongside `get`. A
    ''' failed scan returns False and is ignored here, but `addImpl` has already raised the error.
    ''' </summary>
    Private Sub _timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _timer.Elapsed
        For i As Int64 = 0 To selectors().size - 1
            addImpl(selectors().at(i).dir, selectors().at(i).filter, selectors().at(i).includeSubFolders)
        Next
    End Sub

    ''' <summary>
    ''' Each set reassigns the interval and calls `Start`. The value must be positive, because
    ''' `Timers.Timer` rejects a zero or negative interval.
    ''' </summary>
    Public Property refreshMS() As Int64
        Get
            Return _refreshMS
        End Get
        Set(ByVal Value As Int64)
            _refreshMS = Value

            timer().Interval = Value
            timer().Start()
        End Set
    End Property

End Class
