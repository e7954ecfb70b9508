''' <summary>
''' Applies console-style line handling to text before it reaches the base control. Setting Text
''' first unifies line endings through a shared table of replacement pairs. It then resolves each
''' carriage return that is not followed by a line feed: the text after it overwrites the start of
''' its own line, as on a terminal.
''' </summary>
Public Class ConsoleText

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Read in order, the pairs map both the newline sequence and a bare LF onto a NUL placeholder,
    ''' then turn every NUL back into the newline sequence, so both line-ending forms end up the
    ''' same.
    ''' </summary>
    Protected Friend Shared newlineReplacements As New std.vector(Of std.pair(Of String, String))

    Shared Sub New()
        newlineReplacements.push_back(std.pair.make_pair(Of String, String)(newline.newline.incode(), System.Convert.ToString(ControlChars.NullChar)))
        newlineReplacements.push_back(std.pair.make_pair(Of String, String)(System.Convert.ToString(ControlChars.Lf), System.Convert.ToString(ControlChars.NullChar)))
        newlineReplacements.push_back(std.pair.make_pair(Of String, String)(System.Convert.ToString(ControlChars.NullChar), newline.newline.incode()))
    End Sub

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            ' Empty text skips all processing and goes straight to the base control.
            If Not isemptystring(Value) Then
                strrplc2(Value, newlineReplacements, True)
                Dim newline_ As String = newline.newline.incode()
                Dim idx As Integer = Value.IndexOf(ControlChars.Cr)
                ' A CR as the very last character has nothing after it to overwrite with, so it is
                ' left in place.
                While idx <> -1 AndAlso idx < strlen(Value) - 1
                    ' A CR followed by LF is an ordinary line break and is skipped.
                    If Value(idx + 1) <> ControlChars.Lf Then
                        Dim lastidx As Integer = Value.IndexOf(ControlChars.Cr, idx + 1)
                        If lastidx = -1 Then
                            lastidx = strlen(Value)
                        End If

                        Dim start As Integer
                        If idx > 0 Then
                            ' The current line starts just after the previous newline_; the += 2
                            ' steps over a two-character newline sequence.
                            start = Value.LastIndexOf(newline_, idx - 1)
                            If start = -1 Then
                                start = 0
                            Else
                                start += 2
                            End If
                        Else
                            start = 0
                        End If

                        ' Example: "abcdef" + CR + "XY" gives currentlen 6 and otherlen 2. The
                        ' tail "cdef" is kept, "abcdef" + CR is removed, and "cdef" is reinserted
                        ' after "XY", giving "XYcdef".
                        Dim currentlen As Integer = idx - start
                        Dim otherlen As Integer = lastidx - idx - 1
                        Dim otherstr As String = ""
                        If currentlen > otherlen Then
                            otherstr = strmid(Value, start + otherlen, currentlen - otherlen)
                        End If
                        Value = Value.Remove(start, currentlen + 1)
                        lastidx -= currentlen + 1
                        If Not isemptystring(otherstr) Then
                            Value = Value.Insert(lastidx, otherstr)
                        End If
                        ' Scanning restarts at the rewritten line's start, because its length
                        ' changed.
                        idx = start - 1
                    End If
                    idx = Value.IndexOf(ControlChars.Cr, idx + 1)
                End While
            End If

            MyBase.Text = Value
        End Set
    End Property

End Class
