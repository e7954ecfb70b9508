' Loads a whitespace-separated configuration format into a map from names to lists of strings. An
' ordinary line "name a b c" appends each token to that name's list. A "!begin name" line stores
' every following whole line under name until "!end". "!include file" reads another file in place
' before going on. Lines starting with ";" or "#" are skipped. read, data and contains hold one
' mutex, so a read never interleaves with a lookup, and data hands out a copy.
Imports std
Imports System.IO
Imports System.Threading


Public Class configuration
    'NOTICE: configuration is alwasy in memory, not shared !
    '        if u update config file, others cannot notice the change.
    Protected Friend Class command
        Public Const begin As String = "!begin"
        Public Const [end] As String = "!end"
        Public Const include As String = "!include"
    End Class
    Public commentChars As String = ";#"
    Public stopChars As String = " " & vbTab & vbLf
    Protected Friend config As map(Of String, vector(Of String)) = Nothing
    Protected Friend mutex As Mutex = New Mutex

    'utils
    Protected Friend Function commentline(ByVal line As String) As Boolean
        ' Only the first character is checked; callers pass trimmed, non-empty lines.
        Return commentChars.IndexOf(line.Chars(0)) <> -1
    End Function
    ''' <summary>
    ''' Splits at the first stop character: "hosts a b" gives first "hosts" and second "a b". The
    ''' one character at the split is dropped and the leading blanks of the rest are trimmed.
    ''' </summary>
    Protected Friend Sub seperate(ByVal line As String, ByRef first As String, ByRef second As String)
        Dim lineLen As Integer
        Dim i As Integer
        lineLen = strlen(line)
        i = 0
        While (i < lineLen) AndAlso (stopChars.IndexOf(line.Chars(i)) = -1)
            i += 1
        End While
        first = strleft(line, i)
        kickRightBlank(first)
        second = strright(line, lineLen - i - 1)
        kickLeftBlank(second)
    End Sub
    Protected Friend Function readline(ByVal reader As StreamReader, ByRef line As String, _
                            ByRef first As String, ByRef second As String) As Boolean
        Dim iscomment As Boolean = True
        ' Skips blank and comment lines and returns False only when the stream ends before a
        ' usable line.
        While Not reader.EndOfStream And iscomment
            line = reader.ReadLine
            kickLeftRightBlank(line)
            If Not isemptystring(line) Then
                iscomment = commentline(line)
                If Not iscomment Then
                    seperate(line, first, second)
                End If
            End If
        End While
        Return Not iscomment
    End Function
    Protected Friend Sub beginToEnd(ByVal reader As StreamReader, ByRef items As vector(Of String))
        Dim line As String = Nothing
        Dim first As String = Nothing
        Dim second As String = Nothing
        If items Is Nothing Then
            items = New vector(Of String)
        Else
            items.clear()
        End If
        ' Whole trimmed lines are kept; a line whose first token is "!end" ends the block. The
        ' list is cleared first, so a repeated block replaces the earlier one.
        While readline(reader, line, first, second)
            If first = command.end Then
                Return
            End If
            items.push_back(line)
        End While
    End Sub
    Protected Friend Sub __read(ByVal filename As String)
        ' Any error skips to the next statement. A file that cannot be opened leaves reader as
        ' Nothing, which is reported below.
        On Error Resume Next
        Dim reader As StreamReader = Nothing
        Dim line As String = Nothing
        Dim first As String = Nothing
        Dim second As String = Nothing
        Dim item As vector(Of String) = Nothing
        reader = New StreamReader(New FileStream(filename, FileMode.Open, FileAccess.Read))
        line = Nothing
        first = Nothing
        second = Nothing
        item = Nothing
        If reader Is Nothing Then
            raiseError("failed to open configuation file, filename = " & filename & ", assume empty", errorHandle.errorType.critical, Chr(0), False, 0)
        Else
            While readline(reader, line, first, second)
                If first = command.begin Then
                    'read untill [end]
                    beginToEnd(reader, config(second))
                ElseIf first = command.include Then
                    'reading other configuration file, then come back
                    '==================================================================
                    __read(second)
                    '==================================================================
                Else
                    'append this to first .. 
                    item = config(first)
                    ' Peels one token per pass, so "hosts a b c" appends "a", "b" and "c".
                    ' Repeated lines for one name keep appending.
                    copy(line, second)
                    While Not isemptystring(line)
                        seperate(line, first, second)
                        item.push_back(first)
                        copy(line, second)
                    End While
                End If
            End While
            closestream(reader)
        End If
    End Sub
    'for users
    Public Sub read(ByVal filename As String)
        ' Loading runs under the mutex, so data and contains never see a file half-read.
        If mutex.WaitOne Then
            __read(filename)
            mutex.ReleaseMutex()
        End If
    End Sub


    Default Public ReadOnly Property data(ByVal name As String) As vector(Of String)
        Get
            Dim d As vector(Of String) = Nothing
            Dim cit As map(Of String, vector(Of String)).iterator = Nothing
            If mutex.WaitOne Then
                cit = config.find(name)
                If cit <> config.end Then
                    ' The caller gets a copy, or Nothing when the name is absent.
                    copy(d, (+cit).second)
                End If
                mutex.ReleaseMutex()
            End If
            Return d
        End Get
    End Property
    Public Function contains(ByVal name As String) As Boolean
        contains = False
        If mutex.WaitOne Then
            contains = config.find(name) <> config.end
            mutex.ReleaseMutex()
        End If
    End Function
    ''' <summary>
    ''' Returns defaultValue both when the name is missing and when its list is empty.
    ''' </summary>
    Public Function first(ByVal name As String, Optional ByVal defaultValue As String = "") As String
        Dim it As map(Of String, vector(Of String)).iterator = Nothing
        Dim item As vector(Of String) = Nothing
        first = Nothing
        it = config.find(name)
        If it <> config.end Then
            item = (+it).second
            If item.size > 0 Then
                first = item.at(0)
            Else
                first = defaultValue
            End If
        Else
            first = defaultValue
        End If
    End Function


    Sub New()
        MyBase.new()
        config = New map(Of String, vector(Of String))
    End Sub
End Class
