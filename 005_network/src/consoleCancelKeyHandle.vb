' Catches console control signals, such as Ctrl+C, through SetConsoleCtrlHandler and turns them
' into a flag and an event. registerConsoleExtHandle installs the handler and can also subscribe a
' listener. Only after that registration does the handler raise consoleCancelKeyEvent and block
' until consoleExtHandleFinish, or a subscriber, sets the finish flag. Any signal sets the flag
' that consoleCancelKeyPressed and consoleExtSignal report, and nothing resets that flag.
Imports System.Windows.Forms


Public Module consoleCancelKeyHandle

    Private _consoleExtSignal As Boolean = False
    Private _registerConsoleExtHandle As Boolean = False
    Private _consoleExtHandleFinish As Boolean = False


    Public Event consoleCancelKeyEvent( _
        ByRef consoleExtHandleFinish As Boolean)


    ''' <summary>
    ''' The delegate is held in a module field, so the callback given to native code stays
    ''' referenced for the life of the program.
    ''' </summary>
    Friend handler As New winapi.ConsoleCtrlDelegate(AddressOf ConsoleCtrlHandle)

    Friend Sub waitConsoleExtHandleFinish()

        While Not _consoleExtHandleFinish
            ' DoEvents keeps Windows Forms messages pumping while this thread waits.
            Call Application.DoEvents()
            Call sleep(64)
        End While
    End Sub

    Friend Function ConsoleCtrlHandle( _
           ByVal dwCtrlType As Integer) _
           As Boolean

        _consoleExtSignal = True

        If _registerConsoleExtHandle Then
            ' The subscriber, or the program's main loop, sets the finish flag; this blocks until
            ' it has. The flag is never cleared, so after the first call the wait passes
            ' immediately.
            RaiseEvent consoleCancelKeyEvent( _
                _consoleExtHandleFinish)
            Call waitConsoleExtHandleFinish()
        End If

        ' Returning True tells Windows the signal was handled, so the default handler, which ends
        ' the process on Ctrl+C, does not run.
        Return True
    End Function
    
    Public Function consoleCancelKeyPressed() _
           As Boolean

        Return _consoleExtSignal
    End Function

    Public Function consoleExtSignal() _
           As Boolean

        Return consoleCancelKeyPressed()
    End Function

    Public Sub registerConsoleExtHandle( _
           Optional ByVal eventHandler As consoleCancelKeyEventEventHandler = Nothing)

        If Not winapi.SetConsoleCtrlHandler(handler, True) Then
            raiseError("cannot SetConsoleCtrlHandler, may miss console events.", errorHandle.errorType.exclamation, ChrW(0), False, 0)
            Return
        End If

        _registerConsoleExtHandle = True

        If eventHandler IsNot Nothing Then _
            AddHandler consoleCancelKeyEvent, eventHandler
    End Sub

    Public Sub consoleExtHandleFinish()

        _consoleExtHandleFinish = True
    End Sub
End Module
