''' <summary>
''' Moves text written from any thread onto a Windows Forms control. output appends characters to a
''' locked circular buffer. A timer ticking every idletime milliseconds drains the buffer and
''' marshals the text to the control's thread through Invoke. There invokeMethodImpl appends it and
''' applies the colors, length limit and font supplied by the subclass setters. initial must run
''' before use, and start requires out to be set.
''' </summary>
Public MustInherit Class outmgrBase(Of c As Control)
    Public [out] As c
    Protected Friend WithEvents _timer As Timer
    Protected Friend _buff As std.circle(Of Char)
    Public ReadOnly Property buff() As std.circle(Of Char)
        Get
            Return _buff
        End Get
    End Property
    Public ReadOnly Property timer() As Timer
        Get
            Return _timer
        End Get
    End Property
    Public idletime As Double

    ''' <summary>
    ''' Each setter writes its value into the ByRef argument and returns True to apply it. False
    ''' leaves that property unchanged.
    ''' </summary>
    Protected Friend MustOverride Function setforecolor(ByRef argb As Integer) As Boolean
    Protected Friend MustOverride Function setbackcolor(ByRef argb As Integer) As Boolean
    Protected Friend MustOverride Function setmaxlength(ByRef l As Integer) As Boolean
    Protected Friend MustOverride Function setfontfamily(ByRef s As String) As Boolean
    Protected Friend MustOverride Function setfontsize(ByRef l As Single) As Boolean
    ''' <summary>
    ''' Only enqueues the text. Nothing appears until the next timer tick.
    ''' </summary>
    Public Overridable Function output(ByVal s As String) As Boolean
        SyncLock _buff
            _debug.assert(_buff.push_back(s.ToCharArray, 0, -1, True), "_buff.push() returns false.")
        End SyncLock
        Return True
    End Function
    Protected Overridable Sub initial()
        Me.idletime = def.idletime
        _timer = New Timer
        _timer.Enabled = False
        _buff = New std.circle(Of Char)
        Me.invokeMethod = New invokeDelegate(AddressOf Me.invokeMethodImpl)
    End Sub

    Public Sub New()
        Me.initial()
    End Sub
    Public Sub New(ByVal output As c)
        Me.initial()
        Me.out = output
    End Sub
    Public Sub New(ByVal sleeptime As Double)
        Me.initial()
        Me.idletime = sleeptime
    End Sub
    Public Sub New(ByVal output As c, ByVal sleeptime As Double)
        Me.initial()
        Me.out = output
        Me.idletime = sleeptime
    End Sub

    Public Overridable Function start() As Boolean
        _debug.assert(Me.out IsNot Nothing, "no output control existing")
        ' idletime is in milliseconds and defaults to 100.
        _timer.Interval = Me.idletime
        _timer.Enabled = True
        Return True
    End Function
    Public Overridable Sub [stop]()
        _timer.Enabled = False
    End Sub
    Public Sub restart()
        Me.stop()
        Me.start()
    End Sub
    Public Delegate Sub invokeDelegate(ByVal s As String)
    Public invokeMethod As invokeDelegate
    Protected Overridable Sub invokeMethodImpl(ByVal s As String)
        ' A failing step is skipped, so the remaining styling steps still run.
        On Error Resume Next
        Me.out.Text &= s
        Dim intdata As Integer = Nothing
        Dim colordata As Color = Nothing
        colordata = New Color
        If Me.setforecolor(intdata) Then
            colordata = Color.FromArgb(intdata)
            If Me.out.ForeColor <> colordata Then
                Me.out.ForeColor = colordata
            End If
        End If
        If Me.setbackcolor(intdata) Then
            colordata = Color.FromArgb(intdata)
            If Me.out.BackColor <> colordata Then
                Me.out.BackColor = colordata
            End If
        End If
        If Me.setmaxlength(intdata) Then
            ' Trimming starts only past 1.5 times the limit and keeps the last intdata characters.
            ' With a limit of 1000, it triggers at 1501 characters and leaves 1000, so the text is
            ' not cut on every append.
            If Me.out.Text.Length > intdata * 1.5 Then
                Me.out.Text = Me.out.Text.Substring(Me.out.Text.Length - intdata)
            End If
        End If
        Dim floatdata As Single = Nothing
        Dim stringdata As String = Nothing
        ' The font changes only when both a family and a size are supplied.
        If Me.setfontfamily(stringdata) AndAlso Me.setfontsize(floatdata) Then
            Dim font As Font = New Font(stringdata, floatdata, FontStyle.Regular)
            If Not Me.out.Font.Equals(font) Then
                Me.out.Font = font
            End If
        End If
        Application.DoEvents()
    End Sub
    Private Sub _timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _timer.Tick
        _debug.assert(Me.out IsNot Nothing, "no output control, but passed check in start()?")
        Dim buff As Char() = Nothing
        ' The cheap check outside the lock avoids locking on idle ticks. The check is repeated
        ' inside because another thread may change the buffer in between.
        If Not _buff.empty Then
            SyncLock _buff
                If Not _buff.empty Then
                    _buff.pop_front(buff, 0, -1, False)
                End If
            End SyncLock
            ' Invoke runs invokeMethodImpl on the control's thread and waits for it to finish.
            Me.out.Invoke(Me.invokeMethod, New Object() {New String(buff)})
            Application.DoEvents()
        End If
    End Sub
    Public Class def
        Public Const idletime As Double = 100
    End Class
End Class
