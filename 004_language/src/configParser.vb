' Reads an INI-style file into a map of sections, each holding a map of keys to string values, and
' picks entries according to registered environment tags. A key or section name may be prefixed by
' tags split with environmentMark, as in "prod$web$port=80". match compares an entry's tags with
' curenv, and insert uses the result to decide whether the entry is dropped, added only when
' absent, or allowed to overwrite. open resets the data, keeps any environments registered
' beforehand, and parses line by line. The getparameter, parameter and readlist calls then read
' typed values back out of the map.
Option Strict On
Imports std
Imports System.IO
Imports System.Security.Permissions

Public Class configParser
    Public Const remark As Char = ";"c
    Public Const sectionLeft As Char = "["c
    Public Const sectionRight As Char = "]"c
    Public seperator As String = "="
    Public environmentMark As String = "$"
    ''' <summary>
    ''' Holds lowercase tags. close() empties it, and open fills it with defaults when it is empty.
    ''' </summary>
    Public curenv As [set](Of String) = Nothing 'current environments registered

    Protected data As map(Of String, map(Of String, String)) = Nothing '[section][key]=value

    'data container for every parameters
    Protected Enum matchlevel
        nomatch = 0
        [partial] = 1
        ''' <summary>
        ''' full is -1, so code compares levels by name and never by order.
        ''' </summary>
        full = -1
    End Enum


    'match level.
    Protected Shared Function match(ByVal curenv As [set](Of String), _
                          ByVal matchenv As [set](Of String)) _
                          As matchlevel
        ' With no environments registered, only untagged entries match, and they match fully.
        If (curenv Is Nothing) OrElse curenv.size() = 0 Then
            If (matchenv Is Nothing) OrElse matchenv.size() = 0 Then
                Return matchlevel.full
            Else
                Return matchlevel.nomatch
            End If
        End If
        Dim it As [set](Of String).iterator = Nothing
        Dim ml As matchlevel = matchlevel.full
        it = matchenv.begin
        ' Any tag on the entry that is not registered rejects it: curenv {prod} with tags {prod,
        ' web} gives nomatch.
        While it <> matchenv.end
            If curenv.find(+(+it)) = curenv.end Then
                ml = matchlevel.nomatch
                Exit While
            End If
            it += 1
        End While
        If ml = matchlevel.full Then
            it = curenv.begin
            ' All tags are registered; if curenv has more, the match is only partial. With curenv
            ' {prod, web}, tags {prod} give partial, {prod, web} give full and {} give partial.
            While it <> curenv.end
                If matchenv.find(+(+it)) = matchenv.end Then
                    ml = matchlevel.partial
                    Exit While
                End If
                it += 1
            End While
        End If
        Return ml
    End Function

    ''' <summary>
    ''' Splits "a$b$name" into the tags {a, b} and the name "name", written back through key. Only
    ''' the text after the last mark is the name. Tags are lowercased but the name is not, and an
    ''' existing environments set is cleared first.
    ''' </summary>
    Protected Friend Shared Function separateEnvironments(ByRef key As String, _
                                            ByRef environments As [set](Of String), _
                                            ByVal environmentMark As String) _
                                            As Boolean
        Dim fromPos As Integer
        Dim toPos As Integer

        If environments Is Nothing Then
            environments = New [set](Of String)
        Else
            environments.clear()
        End If

        fromPos = -1
        toPos = key.IndexOf(environmentMark)
        While toPos <> -1
            ' For "prod$web$port": the first pass takes 4 characters from index 0, giving "prod";
            ' the second takes 3 from index 5, giving "web".
            environments.insert(strmid(key, fromPos + 1, toPos - fromPos - 1).ToLower)
            fromPos = toPos
            toPos = key.IndexOf(environmentMark, fromPos + 1)
        End While
        key = strmid(key, fromPos + 1)
        ' False when nothing follows the last mark, e.g. "prod$", and also for an empty key.
        Return Not isemptystring(key)
    End Function
    Protected Friend Shared Function separate(ByVal keyValue As String, ByRef environments As [set](Of String), _
                                              ByRef key As String, ByRef value As String, _
                                              ByVal seperator As String, ByVal environmentMark As String) _
                                              As Boolean
        Dim foundAt As Integer

        ' Splits at the first separator only, so a value may itself contain "=". Spaces around the
        ' separator stay in the key and the value.
        foundAt = keyValue.IndexOf(seperator)
        If foundAt <> -1 Then
            key = strleft(keyValue, foundAt)
            value = strmid(keyValue, foundAt + 1)
        Else
            key = keyValue
            value = ""
        End If
        Return separateEnvironments(key, environments, environmentMark)
    End Function

    'insert a parameter to data
    '[section][m0,m1,m3][key]=value
    '[key]m0 m1 
    Protected Function insert(ByVal section As String, ByVal key As String, ByVal value As String, _
                              ByVal matchenv As [set](Of String), _
                              Optional ByVal ignorematch As Boolean = False) As Boolean
        Dim ml As matchlevel
        Dim it As map(Of String, map(Of String, String)).iterator
        Dim keyvalue As map(Of String, String)

        If ignorematch Then
            ml = matchlevel.full
        Else
            ml = match(curenv, matchenv)
        End If
        If ml <> matchlevel.nomatch Then
            it = data.find(section)
            If it = data.end Then
                ' The section map is created on first use, so entries for the same section name
                ' from several headers end up merged.
                it = data.insert(section, New map(Of String, String))
            End If
            keyvalue = (+it).second
            If ml = matchlevel.full OrElse keyvalue.find(key) = keyvalue.end Then
                keyvalue.insert(key, value)
                Return True
            End If
            ' False means the key already existed and a partial match could not replace it.
            Return False
        Else
            ' A rejected entry counts as success: it was skipped on purpose, not lost.
            Return True
        End If
    End Function
    Protected Function insert(ByVal section As String, ByVal line As String) As Boolean
        Dim key As String
        Dim value As String
        Dim environments As [set](Of String)

        ' Lines that come before any header, or after a skipped one, are refused here.
        If isemptystring(section) Then
            Return False
        End If
        key = ""
        value = ""
        environments = Nothing
        If separate(line, environments, key, value, seperator, environmentMark) Then
            Return insert(section, key, value, environments)
        End If
        Return False
    End Function
    Public Function insert(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        ' Programmatic inserts skip tag matching and always overwrite.
        Return insert(section, key, value, Nothing, True)
    End Function

    'storage environments as map
    Public Function registerEnvironment(ByVal env As String) As Boolean
        If Not isemptystring(env) Then
            curenv.insert(env.ToLower)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' And, not AndAlso, so every entry is registered even after one fails. The result is False if
    ''' any entry is empty, True for an empty vector, and False for Nothing.
    ''' </summary>
    Public Function registerEnvironments(ByVal envs As vector(Of String)) As Boolean
        If envs IsNot Nothing Then
            Dim i As Long
            Dim ret As Boolean = True
            For i = 0 To envs.size - 1
                ret = ret And registerEnvironment(envs.at(i))
            Next
            Return ret
        End If
        Return False
    End Function
    Public Sub registerDefaultEnvironments()
        Dim assembly As System.Reflection.Assembly = Nothing
        'user environments
        assembly = System.Reflection.Assembly.GetEntryAssembly
        If assembly Is Nothing Then
            assembly = System.Reflection.Assembly.GetExecutingAssembly
        End If
        If Not assembly Is Nothing Then
            registerEnvironment(Convert.ToString(assembly.GetName.Version))
            registerEnvironment(Convert.ToString(assembly.GetName.Version.Major) & "." & Convert.ToString(assembly.GetName.Version.Minor))
        End If
        'computer environments
        registerEnvironment(hardware.machinename)
        registerEnvironment(hardware.computername)
        registerEnvironment(file_directory.directoryName(file_directory.parentpath(System.Windows.Forms.Application.ExecutablePath)))
    End Sub

    Public Overridable Function open(ByVal fileName As String) As Boolean
        Const errmsg As String = "cannnot read config file"

        Dim reader As System.IO.StreamReader = Nothing
        Dim section As String = ""
        Dim line As String = ""
        Dim key As String = ""
        Dim value As String = ""
        Dim valuePos As Integer
        Dim sections As [set](Of String)

        ' close() also empties curenv; environments registered before open are kept, and only
        ' without any do the defaults below apply.
        Dim registered As [set](Of String) = curenv
        curenv = Nothing
        close()
        If registered IsNot Nothing Then
            curenv = registered
        End If

        ' Defaults apply only when the caller registered nothing before opening.
        If curenv.size = 0 Then
            registerDefaultEnvironments()
        End If

        Try
            ' If the file cannot be opened the result is False, with data already emptied by
            ' close().
            reader = New StreamReader(New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read))
        Catch
            open = False
            Exit Function
        End Try

        While Not reader.EndOfStream
            'load line, verify, ignore, kickbifora('\s*), kickafter(\s*)
            line = reader.ReadLine
            ' A remark character anywhere cuts the rest of the line, so values cannot contain ";".
            valuePos = line.IndexOf(remark)
            If valuePos <> -1 Then
                line = strleft(line, valuePos)
            End If
            kickLeftRightBlank(line)
            If Not isemptystring(line) Then
                ' A header is any trimmed line that starts with "[" and ends with "]".
                If strsame(line, sectionLeft, strlen(sectionLeft), False) AndAlso _
                    strsame(line, strlen(line) - strlen(sectionRight), sectionRight, 0, strlen(sectionRight), False) Then
                    ' Removes the brackets: "[prod$db]" becomes "prod$db", and
                    ' separateEnvironments then leaves "db" with the tags {prod}.
                    section = strmid(line, 1, strlen(line) - 2)
                    sections = Nothing
                    If separateEnvironments(section, sections, environmentMark) Then
                        ' A header whose tags do not match is skipped, and one without a full
                        ' match is skipped when a section of that name already exists. Setting
                        ' section to Nothing makes the lines that follow be ignored.
                        If match(curenv, sections) = matchlevel.nomatch OrElse _
                           (match(curenv, sections) <> matchlevel.full AndAlso data.find(section) <> data.end) Then
                            section = Nothing
                        End If
                    Else
                        ' separateEnvironments has already set section to the empty name, so the
                        ' lines up to the next header are dropped.
                        raiseError("got invalid section " & strmid(line, 1, strlen(line) - 2) & ", ignore.", errorHandle.errorType.information, Chr(0), False, 0)
                    End If
                Else
                    If Not isemptystring(section) Then
                        insert(section, line)
                    End If
                End If
            End If
        End While
        closestream(reader)
        Return True
    End Function
    ''' <summary>
    ''' Used both to reset and to initialise: it creates data and curenv when they are Nothing,
    ''' which the constructor relies on.
    ''' </summary>
    Public Overridable Sub close()
        If data Is Nothing Then
            data = New map(Of String, map(Of String, String))
        Else
            data.clear()
        End If
        If curenv Is Nothing Then
            curenv = New [set](Of String)
        Else
            curenv.clear()
        End If
    End Sub


    Protected Function getparameter(Of valueT)(ByVal section As String, ByVal key As String, _
                                               ByRef value As valueT, ByVal defaultValue As valueT, _
                                               ByVal neederrmsg As Boolean) As Boolean
        Dim it As map(Of String, map(Of String, String)).iterator = Nothing
        Dim kit As map(Of String, String).iterator = Nothing

        ' value holds the default before the lookup, so every False return leaves the default in
        ' it.
        copy(value, defaultValue)
        it = data.find(section)
        If it = data.end Then
            If neederrmsg Then
                raiseError("no section found in configuration, section = " & section & _
                           ", key = " & key & _
                           ", will use default value " & _
                           "[" & Convert.ToString(defaultValue) & "]" & _
                           " if available", errorHandle.errorType.information, Chr(0), False, 0)
            End If
            Return False
        Else
            kit = (+it).second.find(key)
            If kit = (+it).second.end() Then
                If neederrmsg Then
                    raiseError("no key found in configuration, section = " & section & _
                               ", key = " & key & _
                               ", will use default value " & _
                               "[" & Convert.ToString(defaultValue) & "]" & _
                               " if available", errorHandle.errorType.information, Chr(0), False, 0)
                End If
                Return False
            Else
                ' The stored string is converted to valueT only when the key exists.
                value = convertor.convertor.cast(Of valueT)((+kit).second, False)
                Return True
            End If
        End If
    End Function
    Public Function getparameter(Of valueT)(ByVal section As String, ByVal key As String, _
                                            ByRef value As valueT, ByVal defaultValue As valueT) As Boolean
        Return getparameter(section, key, value, defaultValue, True)
    End Function
    Public Function getparameter(Of valueT)(ByVal section As String, ByVal key As String, _
                                            ByRef value As valueT) As Boolean
        Dim defaultValue As valueT = Nothing
        getparameter = getparameter(section, key, value, defaultValue)
    End Function
    Public Function parameter(Of valueT)(ByVal section As String, ByVal key As String, _
                                         ByVal defaultValue As valueT) As valueT
        Dim value As valueT = Nothing
        getparameter(section, key, value, defaultValue)
        Return value
    End Function
    Public Function parameter(Of valueT)(ByVal section As String, ByVal key As String) As valueT
        Dim value As valueT = Nothing
        Dim defaultValue As valueT = Nothing
        getparameter(section, key, value, defaultValue)
        Return value
    End Function

    ''' <summary>
    ''' Reads key0, key1, … and stops at the first missing index without reporting an error. With
    ''' item0, item1 and item3 present, only two values are returned. The result is True only if at
    ''' least one value was found.
    ''' </summary>
    Public Function readlist(Of valueT)(ByVal section As String, ByVal key As String, ByRef values As vector(Of valueT)) As Boolean
        Dim i As Integer
        If values Is Nothing Then
            values = New vector(Of valueT)
        Else
            values.clear()
        End If
        i = 0
        Dim v As valueT = Nothing
        Dim d As valueT = Nothing
        While getparameter(section, key & Convert.ToString(i), v, d, False)
            values.push_back(v)
            i += 1
        End While
        Return values.size > 0
    End Function
    Public Function existSection(ByVal sectionName As String) As Boolean
        ' Relies on section() returning Nothing for an unknown name.
        Return Not section(sectionName) Is Nothing
    End Function
    Public Function existParameter(ByVal section As String, ByVal key As String) As Boolean
        Dim sit As map(Of String, map(Of String, String)).iterator = Nothing
        Dim kit As map(Of String, String).iterator = Nothing
        sit = data.find(section)
        If sit = data.end Then
            Return False
        End If
        Return (+sit).second.find(key) <> (+sit).second.end
    End Function
    ''' <summary>
    ''' Returns the section's own inner map as stored in data, or Nothing when the section is
    ''' absent.
    ''' </summary>
    Public Function section(ByVal sectionName As String) As map(Of String, String)
        Dim sit As map(Of String, map(Of String, String)).iterator = Nothing
        sit = data.find(sectionName)
        If sit = data.end Then
            Return Nothing
        End If
        Return (+sit).second
    End Function
    Public Shared Operator +(ByVal this As configParser) As map(Of String, map(Of String, String))
        Return this.data
    End Operator

    Public Sub New()
        MyBase.New()
        ' close() creates the empty data and environment set that insert and open expect.
        close()
    End Sub
    Public Sub New(ByVal fileName As String)
        MyBase.New()
        ' open's result is ignored; on failure the parser is simply empty.
        open(fileName)
    End Sub

    Public Shared Sub unittest()
        Dim cp As configParser
        cp = New configParser
        cp.open("config.ini")
    End Sub
End Class
