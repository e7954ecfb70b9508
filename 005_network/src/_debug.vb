''' <summary>
''' Formats stack information and stops the program when a check fails. callingcode describes one
''' stack frame as file(line):module.method, starting at its own caller and moving further up by
''' additionalJump, and writes ##MISSING_PDB## when no file is known; invokingcode adds one level so
''' that it skips itself. When assert gets False, it appends CR LF and the call stack to its message
''' and raises a critical error. It then waits for a key if the program is in debug mode with
''' console display, and ends the process with -1 if it is not in debug mode. Debug mode is fixed on
''' in DEBUG builds; otherwise it follows INDEBUGMODE, which setdebugmode sets. debugpause acts only
''' in debug mode, and either waits for a key or sleeps for 30 seconds, one second at a time.
''' </summary>
Public Module _debug

    Public INDEBUGMODE As Boolean = False


    Public Function callstack() _
        As String


        Dim v As New System.Diagnostics.TraceEventCache()
        Return v.Callstack
    End Function


    Public Function callingcode( _
        Optional ByVal additionalJump As Integer = 0) _
        As String

        Dim s As String = Nothing

        Dim sf As System.Diagnostics.StackFrame = Nothing
        Dim i As Integer = 1
        i += additionalJump

        sf = New System.Diagnostics.StackFrame(i, True)

        If sf.GetFileName = Nothing Then
            s = "##MISSING_PDB##"
        Else
            s = sf.GetFileName

            s &= "("
            s &= Convert.ToString(sf.GetFileLineNumber)
            s &= ")"
        End If

        s &= ":"
        s &= sf.GetMethod.Module.Name
        s &= "."
        s &= sf.GetMethod.Name

        Return s
    End Function


    Public Function invokingcode( _
        Optional ByVal additionalJump As Integer = 0) _
        As String

        Return callingcode(additionalJump + 1)
    End Function


    Public Sub assert( _
        ByVal v As Boolean, _
        Optional ByVal msg As String = Nothing)

        If Not v Then
            If msg Is Nothing Then
                msg = "assert failed."
            Else
                msg = "assert failed, " & msg
            End If

            msg &= newline.newline.incode
            msg &= _debug.callstack

            raiseError(msg, errorHandle.errorType.critical, ChrW(0), False, 1)

            If isdebugmode Then
                If errorHandle.errorHandle.mode = errorHandle.displayMode.console Then
                    pause()
                End If
            Else
                _process.forceQuit(-1)
            End If
        End If

        Return
    End Sub


    Public Sub setdebugmode()
        INDEBUGMODE = True
    End Sub

#If DEBUG Then
    Public Function isdebugmode() As Boolean

        Return True
    End Function
#Else
    Public Function isdebugmode() As Boolean

        Return INDEBUGMODE
    End Function
#End If

    Public Sub debugpause( _
        Optional ByVal needKeyInput As Boolean = True)

        If Not _debug.isdebugmode Then
            Return
        End If

        If needKeyInput Then
            pause()
        Else
            Console.Write("wait 30 seconds")

            Dim i As Integer = 0
            While i < 30
                Call sleep(1000)
                Console.Write(".")
                i += 1
            End While

            Console.Write(Convert.ToChar(13))
        End If

        Return
    End Sub

    Public Sub pause( _
        Optional ByVal showMessage As Boolean = True)

        On Error Resume Next

        If showMessage Then _
            Console.Write("press any key to continue")
        Dim i As Char = Console.ReadKey.KeyChar
        If showMessage Then _
            Console.Write(Convert.ToChar(13))
    End Sub
End Module
