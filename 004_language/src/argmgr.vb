' Parses a command-line array into a map from switch name to the list of values that follow it,
' and answers lookups on that map. A token starting with '-' or '/' opens a new entry. Any other
' token is appended to the entry of the latest switch, so tokens before the first switch are
' addressed under the empty name that curname starts with. The lookup functions take the same
' lcase flag as parse and lower the queried name, so they match a map built with lowercase keys.
Imports System.Runtime.CompilerServices

Public Class argmgr
  Public Const argprefix As String = "-/"

  ''' <summary>
  ''' parse command line
  ''' </summary>
  ''' <param name="values">initialized or unique</param>
  ''' <remarks>每一个参数是一个pair</remarks>
  Public Shared Sub parse(ByVal args As String(), ByRef values As std.map(Of String, std.vector(Of String)), Optional ByVal lcase As Boolean = False)
    If values Is Nothing Then
      values = New std.map(Of String, std.vector(Of String))
    Else
      values.clear()
    End If

    Dim curname As String = ""

    For i As Integer = 0 To args.Length - 1
      Dim curarg As String = Nothing
      If lcase Then
        curarg = args(i).ToLower
      Else
        curarg = args(i)
      End If

      ' The strlen check keeps an empty token from being indexed; it is treated as a value.
      ' Example: "-out a b" gives out → [a, b].
      If strlen(curarg) > 0 AndAlso argprefix.IndexOf(curarg(0)) <> -1 Then
        ' Only the first character is dropped, so "--x" is stored under the name "-x".
        curname = strmid(curarg, 1)
        values.insert(curname, New std.vector(Of String))
      Else
        values.data(curname).push_back(curarg)
      End If
    Next
  End Sub

  Public Shared Function contains(ByVal args As std.map(Of String, std.vector(Of String)), ByVal argument As String, Optional ByVal lcase As Boolean = False) As Boolean
    If lcase Then
      Return args.find(argument.ToLower) <> args.end
    Else
      Return args.find(argument) <> args.end
    End If
  End Function
  Public Shared Function containsValue(ByVal args As std.map(Of String, std.vector(Of String)), ByVal argument As String, Optional ByVal lcase As Boolean = False) As Boolean
    If lcase Then
      Return (contains(args, argument, lcase) AndAlso args.data(argument.ToLower).size > 0)
    Else
      Return (contains(args, argument, lcase) AndAlso args.data(argument).size > 0)
    End If
  End Function
  Public Shared Function getfirstvalue(ByVal args As std.map(Of String, std.vector(Of String)), ByVal argument As String, ByRef value As String, Optional ByVal lcase As Boolean = False) As Boolean
    Dim cur As std.map(Of String, std.vector(Of String)).iterator = Nothing
    If lcase Then
      cur = args.find(argument.ToLower)
    Else
      cur = args.find(argument)
    End If
    ' A switch given with no values, such as "-v" alone, still returns False here, with value set
    ' to Nothing.
    If cur = args.end OrElse cur.data.second.size = 0 Then
      value = Nothing
      Return False
    Else
      copy(value, cur.data.second.at(0))
      Return True
    End If
  End Function

  Public Shared Function getfirstvalue(Of t)(ByVal args As std.map(Of String, std.vector(Of String)), ByVal argument As String, ByRef value As t, Optional ByVal lcase As Boolean = False) As Boolean
    Dim v As String = Nothing
    If getfirstvalue(args, argument, v, lcase) Then
      ' Convert.ChangeType throws if the text cannot be converted, for example "abc" to Integer; a
      ' missing value returns False instead.
      value = CType(Convert.ChangeType(v, GetType(t)), t)
      Return True
    Else
      Return False
    End If
  End Function
End Class
