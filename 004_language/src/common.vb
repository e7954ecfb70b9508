' Provides string helpers. strrplc2 applies a list of search/replacement pairs to a string.
' strsepar splits a string on any character in a separator set; it can keep quoted sections whole
' or collect the pieces into a set. fitfilter and fitfilterSet match names against wildcard
' filters through stringfilter. The quoted split falls back to the plain split when no quote
' characters are given, and the set variant is built on the plain vector split.
Imports convertor.convertor
Imports System.Runtime.InteropServices

Public Module common
  ''' <summary>
  ''' 替换字符串. 
  ''' </summary>
  Public Sub strrplc2(ByRef str As String, ByVal trans() As std.pair(Of String, String), Optional ByVal carecase As Boolean = True)
    ' An empty input string is returned unchanged.
    If Not isemptystring(str) Then
      Dim i As Integer = 0
      If carecase Then
        '当主串由短变长时, 串替换一遍为宜, 这样也比较快. 否则用下面的方法.
        For i = 0 To trans.Length - 1
          str = str.Replace(trans(i).first, trans(i).second)
        Next
      Else
        Dim translenvec As std.vector(Of Integer) = Nothing
        If Not trans Is Nothing Then
          translenvec = New std.vector(Of Integer)
          For i = 0 To trans.Length - 1
            translenvec.push_back(strlen(trans(i).first))
          Next

          Dim j As Integer
          '如果是在主串片由小变大时这个算法比较快, 但是反之亦然.
          i = 0
          ' A single left-to-right scan tries the pairs in order at each position, and the first
          ' pair that matches wins. After a replacement, i skips past the inserted text so that
          ' text is not scanned again. With the same pairs (a→b),(b→c), "ab" becomes "bc".
          While i < strlen(str)
            For j = 0 To trans.Length - 1
              If strsame(str, i, trans(j).first, 0, translenvec.at(j), False) Then
                str = strleft(str, i) & trans(j).second & strright(str, strlen(str) - i - translenvec.at(j))
                i += strlen(trans(j).second)
                Exit For
              End If
            Next
            ' j equals trans.Length only when no pair matched, and then the scan moves on by one
            ' character.
            If j = trans.Length Then
              i += 1
            End If
          End While
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' 替换字符串. vector. 
  ''' </summary>
  Public Sub strrplc2(ByRef str As String, ByVal trans As std.vector(Of std.pair(Of String, String)), Optional ByVal carecase As Boolean = True)
    strrplc2(str, trans.dataSeries, carecase)
  End Sub
  ''' <summary>
  ''' 输出所有过滤后的创建结果
  ''' </summary>
  ''' <param name="str">串</param>
  ''' <param name="seperators">分隔符. 支持多字符的情况. "abc", 串是否含有'a'||'b'||'c'等于三种都分隔. </param>
  ''' <param name="surroundstr">引号.</param>
  ''' <param name="ignoreEmptyEntity">是否只返回非零元素</param>
  ''' <param name="ignoreSurroundChar">是否忽略surround chars.</param>
  ''' <param name="result">创建结果</param>
  ''' <remarks>每一个result的顺序是从左到右的. </remarks>
  Public Sub strsepar(ByVal str As String, ByVal seperators As String, ByRef result As std.vector(Of String), ByVal surroundStr As String, Optional ByVal ignoreEmptyEntity As Boolean = False, Optional ByVal ignoreSurroundChar As Boolean = True)
    If isemptystring(surroundStr) Then
      strsepar(str, seperators, result, ignoreEmptyEntity)
    Else
      If result Is Nothing Then
        result = New std.vector(Of String)
      Else
        result.clear()
      End If

      If isemptystring(seperators) Then
        result.push_back(str)
      Else
        Dim strbegin As Integer = 0
        Dim i As Integer = 0
        Dim strsize As Integer = strlen(str)
        Dim bsurrounded As Boolean = False
        ' Example: a,"b,c",d with separator ',' and quote '"' yields a, then b,c (the comma inside
        ' the quotes does not split), then d.
        For i = 0 To strsize - 1
          ' Every quote character toggles the quoted state; opening and closing quotes need not be
          ' the same character.
          If Not (surroundStr.IndexOf(str(i)) = -1) Then
            bsurrounded = Not bsurrounded

            If Not bsurrounded Then
              ' With ignoreSurroundChar, strbegin already points past the opening quote, so the
              ' piece excludes both quotes. Otherwise strbegin sits on the opening quote, and the
              ' length +1 includes the closing one.
              If ignoreSurroundChar Then
                ' An empty pair of quotes yields no piece when ignoreEmptyEntity is set.
                If ignoreEmptyEntity AndAlso strbegin >= i Then
                  '当前串为空, 就不加进去result
                Else
                  result.push_back(strmid(str, strbegin, i - strbegin))
                End If
              Else
                If ignoreEmptyEntity AndAlso strbegin >= i - 1 Then
                Else
                  result.push_back(strmid(str, strbegin, i - strbegin + 1))
                End If
              End If
              strbegin = i + 1
            Else
              If ignoreSurroundChar Then
                strbegin = i + 1
              Else
                strbegin = i
              End If
            End If
          Else
            ' A separator directly after a quote character does not split, because the closing
            ' quote already ended that piece; it is only stepped over.
            If Not (bsurrounded OrElse (seperators.IndexOf(str(i)) = -1) OrElse (i <> 0 AndAlso Not (surroundStr.IndexOf(str(i - 1)) = -1))) Then
              If ignoreEmptyEntity AndAlso ((ignoreSurroundChar AndAlso strbegin < i) OrElse (Not ignoreSurroundChar AndAlso strbegin < i - 1)) OrElse (Not ignoreEmptyEntity) Then
                result.push_back(strmid(str, strbegin, i - strbegin))
              End If
              strbegin = i + 1
            ElseIf Not (bsurrounded OrElse (seperators.IndexOf(str(i)) = -1)) Then
              strbegin = i + 1
            End If
          End If
        Next
        ' After the For loop, i equals strsize, so any remaining text is pushed. A trailing
        ' separator adds no empty piece here: "a," yields only "a".
        If strbegin < i Then
          result.push_back(strmid(str, strbegin, i - strbegin))
        End If
      End If

      ' Pieces were pushed left to right; reverse() only trims the storage, keeping that order.
      result.reverse()
    End If
  End Sub
  Public Sub strsepar(ByVal str As String, ByVal seperators As String, ByRef result As std.vector(Of String), Optional ByVal ignoreEmptyEntity As Boolean = False)
    'append is a obsolete function.
    'This function is faster than appending.
    If result Is Nothing Then
      result = New std.vector(Of String)
    Else
      result.clear()
    End If
    If isemptystring(seperators) Then
      result.push_back(str)
    Else
      Dim i As Integer = 0
      Dim strbegin As Integer = 0
      Dim curpos As Integer = 0
      Dim strsize As Integer = strlen(str)
      Dim seplen As Integer = strlen(seperators)
      ' The loop continues while strbegin <= strsize, so a trailing separator produces a final
      ' empty piece, and an empty input produces one empty piece unless ignoreEmptyEntity is set.
      While strbegin <= strsize
        ' curpos defaults to the end of the string, so the last piece runs to the end, and
        ' strbegin then becomes strsize+1, which ends the loop.
        curpos = strsize
        ' The nearest occurrence of any separator character ends the piece. Example: "a;b,c" with
        ' ",;" gives a, b, c.
        For i = 0 To seplen - 1
          Dim pos As Integer = str.IndexOf(seperators(i), strbegin)
          If pos < curpos And pos <> -1 Then
            curpos = pos
          End If
        Next
        If Not ignoreEmptyEntity Or (curpos - strbegin > 0) Then
          result.push_back(strmid(str, strbegin, curpos - strbegin))
        End If
        strbegin = curpos + 1
      End While
    End If
    'it has no free now for vector, this can be called once for while a while.
    result.freeMemory()
  End Sub
  Public Sub strsepar(ByVal str As String, ByVal seperators As String, ByRef result As std.set(Of String), Optional ByVal ignoreEmptyEntity As Boolean = False)
    If result Is Nothing Then
      result = New std.set(Of String)
    Else
      result.clear()
    End If
    Dim r As std.vector(Of String) = Nothing
    strsepar(str, seperators, r, ignoreEmptyEntity)
    ' Duplicate pieces collapse in the set.
    For i As Long = 0 To r.size - 1
      result.insert(r.at(i))
    Next
  End Sub

  ''' <param name="filterSet">过滤器集合</param>
  Public Function fitfilterSet(ByVal filterSet As std.vector(Of String), ByVal name As String, Optional ByVal careCase As Boolean = False) As Boolean

    Return stringfilter.stringfilter.fitfilterList(filterSet, name, careCase)
  End Function
  ''' <summary>
  ''' 匹配过滤字符串 
  ''' </summary>
  ''' <param name="filter">过滤器, window union format, *, ?, |, -, ||, &&, 最简单的类型为xxx, 全部只含有正常的字符. </param>
  ''' <param name="name">过滤目标</param>
  ''' <remarks>ismatch是有一定的优先级的, 优先级依赖于子串的构成.</remarks>
  Public Function fitfilter(ByVal filter As String, ByVal name As String, Optional ByVal careCase As Boolean = False) As Boolean
    Dim matchret As Boolean = False
    '如果是null, 匹配任何字符串成功.
    Dim lret As Integer = stringfilter.stringfilter.fitfilter(filter, name, careCase)
    ' A result of 0 counts as a match when the filter begins with '-'. Any result other than 0 or
    ' 1 leaves matchret False.
    If lret = 0 Then
      If strlen(filter) > 0 AndAlso filter(0) = "-"c Then
        matchret = True
      Else
        matchret = False
      End If
    ElseIf lret = 1 Then
      matchret = True
    End If
    Return matchret
  End Function
End Module
