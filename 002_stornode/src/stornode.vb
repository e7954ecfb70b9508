' Runs the storage node process: main sets up logging, takes an optional config path from the
' first argument, hooks unhandled exceptions, starts the services and then blocks in monitor.
' monitor polls slice and server health each second until a console cancel signal or a failure,
' then shuts down. A config change stops and restarts the services with restart set, which keeps
' monitor looping during the gap. The slice manager is made once and reused, while a new node
' server is created on each start.
Imports storoom
Imports system.byte
Imports xcomm
Imports nettalk
Imports driveScan
Imports databaseproxy
Imports xmldatabase
Imports storoomc
Module stornode
  Public Const defaultConfigfile = "stornode.ini"
  Friend configfile as String = defaultConfigfile
  Friend WithEvents config As configMonitor = Nothing

  Friend slicemgr as slices = nothing
  Friend server as nodeserver = nothing
  ''' <summary>
  ''' True only while a config change restarts the services; monitor treats that time as healthy and
  ''' startService skips opening the config.
  ''' </summary>
  Friend restart as Boolean = False
  Public unhandledExceptionHandle As Global.unhandledException.UnhandledExceptionDelegate = AddressOf unhandledException

  ''' <summary>
  ''' Services are stopped before they start again, so the old server and slices are closed first.
  ''' </summary>
  Private Sub config_ConfigChanged() Handles config.ConfigChanged
    restart = True

    shutdownService

    startService

    restart = False
  End Sub

  Private Sub config_ConfigfileDeleted() Handles config.ConfigfileDeleted
    ' response to deleted config file
    If configDeletedOperation(configfile) Then
      shutdown()
    End If
  End Sub

  Friend Sub startService()
    ' The config is made and opened once; on a restart the monitor has already re-read it, and the
    ' services start again with the new settings.
    If config Is Nothing OrElse restart Then
      If config Is Nothing Then config = New ConfigMonitor
      If Not restart AndAlso Not config.open(configfile) Then
        raiseError("failed to open configfile " & configfile & ", start shutdown", errorHandle.errorType.fatalError, ChrW(0), False, 0)
        shutdown()
      Else
        ' The slice manager survives restarts; its cache and hold time settings are reapplied from
        ' the new config each time.
        If slicemgr Is Nothing Then
          slicemgr = New slices
        End If
        slicemgr.enablecache = config.parameter("stornode", "enablecache", True)
        ' Default hold time is 48000 when the config does not set it.
        slicemgr.distributeOperationHoldtime = config.parameter("stornode", "distributeOperationHoldtime", 48000L)
        slicemgr.start()

        server = New nodeserver
        server.start()
      End If
    End If
  End Sub

  Friend Sub shutdownService()
    If server IsNot Nothing Then server.stop()
    If slicemgr IsNot Nothing Then slicemgr.close()
  End Sub

  ''' <summary>
  ''' The destructor and services stop before error handling is finalised, and the process is
  ''' force-quit with code 0.
  ''' </summary>
  Friend Sub shutdown()
    destructor.stop()
    shutdownService()
    errorHandle.errorHandle.finalize()

    _process.forceQuit(0)
  End Sub

  Friend Sub monitor()
    consoleCancelKeyHandle.registerConsoleExtHandle(Nothing)

    Do While Not consoleCancelKeyHandle.consoleExtSignal() AndAlso (restart OrElse (slicemgr.health AndAlso server.health))
      base.sleep(1000)
    Loop

    ' A cancel signal is logged as a plain error; otherwise the failed component is named as
    ' fatal, slices checked first.
    If Not consoleCancelKeyHandle.consoleExtSignal() Then
      If Not slicemgr.health Then
        raiseError("slices engender an error, start shutdown.", errorHandle.errorType.fatalError, ChrW(0), False, 0)
      ElseIf Not server.health Then
        raiseError("server engender an error, start shutdown.", errorHandle.errorType.fatalError, ChrW(0), False, 0)
      End If
    Else
      raiseError("terminating signal caught, start shutdown.", errorHandle.errorType.error, ChrW(0), False, 0)
    End If

    shutdown()

    consoleCancelKeyHandle.consoleExtHandleFinish()
  End Sub

  Public Sub main(ByVal args As String())
    errorHandle.errorHandle.initial(defaultLogFilename, errorHandle.errorHandle.fileNameSuffix)

    ' Only the first argument is read; others are ignored.
    If args.Length > 0 Then
      configfile = args(0)
      raiseError("use argument0 " & configfile & " as config file, instead of default config file", errorHandle.errorType.error, ChrW(0), False, 0)
    End If

    Global.unhandledException.registerUnhandledException(unhandledExceptionHandle)

    destructor.start()
    startService()
    monitor()
  End Sub
  Public Sub unhandledException(ByVal ex as System.Exception)
    shutdown
  End Sub
End Module
