' Wraps startmainBase and finishmainBase so that errorHandle.errorHandle.flush is run by timer3 at
' an interval of 1000 * 30 from start until finish.
Option Strict On
Imports System

Public Module consoleApplication2
    Public errorhandleflushTimer3Index As Guid = Nothing
    Private Sub adderrorhandleflushcall()
        ' The returned id is kept so that finishmain can remove the same call.
        errorhandleflushTimer3Index = timer3.addcall(AddressOf errorHandle.errorHandle.flush, 1000UL * 30UL)
        assert(errorhandleflushTimer3Index <> Nothing, "cannot add errorhandle flush call to timer3.")
    End Sub
    Public Sub startmain()
        startmainBase()
        adderrorhandleflushcall()
    End Sub
    Public Sub startmain(ByVal unhandledExceptHandler As unhandledException.UnhandledExceptionDelegate)
        startmainBase(unhandledExceptHandler)
        adderrorhandleflushcall()
    End Sub
    Public Sub finishmain()
        ' The flush call is removed before timer3 is stopped and the base shutdown runs.
        assert(timer3.removecall(errorhandleflushTimer3Index), "cannot remove timer3 call for errorhandle.")
        timer3.stop()
        finishmainBase()
    End Sub
End Module
