''' <summary>
''' Checks that a line built by patchupErrMsg breaks back up through breakupErrMsg into the warning
''' type, its letter w, a time as long as shortTime gives, and the message text, and that a line
''' with no separator is refused.
''' </summary>
Public Class errorHandleTest
    <Fact>
    Public Sub logLineBreaksUpIntoTypeTimeAndText()
        Dim line As String = patchupErrMsg("disk is full", errorHandle.errorType.warning)
        Dim t As errorHandle.errorType
        Dim c As Char
        Dim time As String = Nothing
        Dim msg As String = Nothing
        Check.True(breakupErrMsg(line, t, c, time, msg))
        Check.Equal(errorHandle.errorType.warning, t)
        Check.Equal("w"c, c)
        Check.Equal(shortTime(" ", "-", ":").Length, time.Length)
        Check.Equal("disk is full", msg)
        Check.False(breakupErrMsg("no separator here", t, c, time, msg))
    End Sub
End Class
