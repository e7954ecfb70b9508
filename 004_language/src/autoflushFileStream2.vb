''' <summary>
''' Makes a file stream that is flushed periodically. The constructor registers autoflush with
''' tick1s and keeps the returned Guid, and Close asserts removal of that Guid from timer3 before
''' closing the base stream.
''' </summary>
Public Class autoflushFileStream2 : Inherits autoflushFileStream
  Private timer3Index As Guid
  Public Sub New(ByVal file As String, ByVal mode As IO.FileMode, Optional ByVal access As IO.FileAccess = IO.FileAccess.ReadWrite, Optional ByVal share As IO.FileShare = IO.FileShare.Read, Optional ByVal bufferSize As Integer = 4096, Optional ByVal useAsync As Boolean = False)
    MyBase.New(file, mode, access, share, bufferSize, useAsync)
    timer3Index = tick1s.addcall(AddressOf autoflush)
  End Sub
  Public Overridable Sub autoflush()
    flush()
  End Sub
  Public Overrides Sub Close()
    assert(timer3.removecall(timer3Index), "cannot remove timer3 call.")
    MyBase.Close()
  End Sub
End Class
