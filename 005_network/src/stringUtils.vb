Option Explicit On 
Option Strict On

Imports System
Imports System.Text
Imports System.Text.Encoding
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Convert

Imports convertor
Imports language

Imports Microsoft.VisualBasic

''' <summary>
''' string utilities.
''' </summary>
Public Module stringUtils
#Region "ordinary checking"
	''' <summary>
	''' check if the given char-array is empty.
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function isemptystring(ByVal c() As Char) As Boolean
		Return c Is Nothing OrElse c.Length = 0
	End Function

	''' <summary>
	''' check if the given string is empty.
	''' </summary>
	''' <param name="str"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function isemptystring(ByVal str As String) As Boolean
		Return str Is Nothing OrElse isemptystring(str.ToCharArray())
	End Function

	''' <summary>
	''' check if the given StringBuilder is empty.
	''' </summary>
	''' <param name="str"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function isemptystring(ByVal str As StringBuilder) As Boolean
		Return str Is Nothing OrElse str.Length = 0
	End Function
#End Region

#Region "ordinary modify"
	''' <summary>
	''' remove chars in s if it appears in str.
	''' </summary>
	''' <param name="str"></param>
	''' <param name="kicks"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function kickChars(ByRef str As String, ByVal kicks As String) As Boolean
		If (isemptystring(kicks)) Then
			Return False
		End If

		Dim i As Long = 0
		Do While i < strlen(str)
			If kicks.IndexOf(str(CInt(i))) <> -1 Then
				str = str.Remove(CInt(i), 1)
				i = i - 1
			End If

			i = i + 1
		Loop

		Return True
	End Function

	''' <summary>
	''' kick left passed chars.
	''' </summary>
	''' <param name="str"></param>
	''' <param name="kickChars"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function kickLeft(ByRef str As String, ByVal kickChars As String) As Boolean
		If isemptystring(str) Then
			Return False
		End If

		Dim j As Long

		Dim len As Long = strlen(str)

		For j = 0 To len - 1
			If kickChars.IndexOf(str(CInt(j))) = -1 Then
				Exit For
			End If
		Next

		If j > 0 Then
			str = strright(str, len - j)
		End If

		Return True
	End Function

	''' <summary>
	''' kick right passed chars.
	''' </summary>
	''' <param name="str"></param>
	''' <param name="kickChars"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function kickRight(ByRef str As String, ByVal kickChars As String) As Boolean
		If isemptystring(str) Then
			Return False
		End If

		Dim j As Long

		Dim len As Long = strlen(str)

		For j = len - 1 To 0 Step -1
			If kickChars.IndexOf(str(CInt(j))) = -1 Then
				Exit For
			End If
		Next
		If j < len - 1 Then
			str = strleft(str, j + 1)
		End If

		Return True
	End Function

	''' <summary>
	''' kick passed chars for every point of string.
	''' </summary>
	''' <param name="str"></param>
	''' <param name="kickChars"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function kickLeftRight(ByRef str As String, ByVal kickChars As String) As Boolean
		Return kickLeft(str, kickChars) AndAlso kickRight(str, kickChars)
	End Function

	' kick left blanks.
	''' <summary>
	''' kick blank chars at left of string
	''' </summary>
	''' <param name="str"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Function kickLeftBlank(ByRef str As String) As Boolean
		Return kickLeft(str, spaceChars)
	End Function

	''' <summary>
	''' kick blank chars at right of string
	''' </summary>
	''' <param name="str"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Function kickRightBlank(ByRef str As String) As Boolean
		Return kickRight(str, spaceChars)
	End Function

	''' <summary>
	''' kick blank chars at left and right of string
	''' </summary>
	''' <param name="str"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Function kickLeftRightBlank(ByRef str As String) As Boolean
		Return kickLeftBlank(str) AndAlso kickRightBlank(str)
	End Function

	''' <summary>
	''' cut string at specifies characters.
	''' </summary>
	''' <param name="str"></param>
	''' <param name="length"></param>
	''' <remarks></remarks>
	Sub cutstring(ByRef str As String, ByVal length As Long)
		If str IsNot Nothing AndAlso str.Length > length Then
			str = str.Substring(0, CInt(length))
		ElseIf str Is Nothing Then
			str = ""
		End If
	End Sub
#End Region

#Region "ordinary checking"
	''' <summary>
	''' check wether the char is mark.
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ismark(ByVal c As Char) As Boolean
		Return marks.IndexOf(c) <> -1
	End Function

	''' <summary>
	''' check wether the char is newline char.
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function isnewline(ByVal c As Char) As Boolean
		Return newlineChars.IndexOf(c) <> -1				' also can use c = CR or c = LF.
	End Function

	''' <summary>
	''' check wether the char is blank chars.
	''' also adapt to chinese spaces.
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function isspace(ByVal c As Char) As Boolean
		Return spaceChars.IndexOf(c) <> -1
	End Function

	''' <summary>
	''' check wether a char can fit in ascii-table.
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function isasciifit(ByVal c As Char) As Boolean
		Return c <= Chr(127) AndAlso c >= Chr(0)
	End Function

	''' <summary>
	''' check wether a char can fit in high bit ascii-table.
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function isasciiextendfit(ByVal c As Char) As Boolean
		Return c <= Chr(&HFF) AndAlso c >= Chr(0)
	End Function

	''' <summary>
	''' check wether a char is left-bracket.
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function isleftbracket(ByVal c As Char) As Boolean
		Return leftBrackets.IndexOf(c) <> -1
	End Function

	''' <summary>
	''' check wether a char is right bracket
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function isrightbracket(ByVal c As Char) As Boolean
		Return rightBrackets.IndexOf(c) <> -1
	End Function

	''' <summary>
	''' check wether a char is left/right bracket
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function isbracket(ByVal c As Char) As Boolean
		Return isleftbracket(c) OrElse isrightbracket(c)
	End Function

	''' <summary>
	''' check wether a char is digit.
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function isdigit(ByVal c As Char) As Boolean
		Return digits.IndexOf(c) <> -1
	End Function

	''' <summary>
	''' check wether a char is hex-digit.
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ishexdigit(ByVal c As Char) As Boolean
		Return hexdigits.IndexOf(c) <> -1
	End Function
#End Region

#Region "ordinary conversion"
	''' <summary>
	''' char-checking delegates
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Delegate Function charCheck(ByVal c As Char) As Boolean

	''' <summary>
	''' do char-checking for every position of the string.
	''' </summary>
	''' <param name="str"></param>
	''' <param name="f"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strform(ByVal str As String, ByVal f As charCheck) As Boolean
		Dim i As Long = 0
		Dim len As Long = 0

		If Not isemptystring(str) Then
			len = strlen(str)
			For i = 0 To len - 1
				If Not f(str(CInt(i))) Then Exit For
			Next
		End If

		Return i = len
	End Function

	''' <summary>
	''' kick newline char.
	''' </summary>
	''' <param name="str"></param>
	''' <remarks></remarks>
	Public Sub kickNewlineChar(ByRef str As String)
		Dim len As Long
		If Not isemptystring(str) Then
			len = str.Length - 1
			Do While len >= 0 AndAlso (str(CInt(len)) = ControlChars.Lf OrElse str(CInt(len)) = ControlChars.Cr)
				len = len - 1
			Loop

			str = strleft(str, len + 1)
		End If
	End Sub

	''' <summary>
	''' kick all chars between pair of strings.
	''' </summary>
	''' <param name="content"></param>
	''' <param name="left"></param>
	''' <param name="right"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function kickBetween(ByRef content As String, ByVal left As String, ByVal right As String) As String
		Dim state As Long = 0
		Dim idx As Long
		Dim len1 As Long
		Dim len2 As Long

		Dim ret As StringBuilder = Nothing

		len1 = strlen(left)
		len2 = strlen(right)

		ret = New StringBuilder(ToInt32(strlen(content)))
		For idx = 0 To strlen(content) - 1
			If strsame(content, idx, left, 0, len1) Then
				state = state + 1
				idx = idx + (len1 - 1)
			ElseIf strsame(content, idx, right, 0, len2) AndAlso (state > 0) Then
				state = state - 1
				idx = idx + (len2 - 1)
			Else
				If state = 0 Then
					ret.Append(content(CInt(idx)))
				End If
			End If
		Next

		content = ret.ToString()
		Return content
	End Function

	''' <summary>
	''' convert 16-hex-decimal to char.
	''' </summary>
	''' <param name="hex"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function hextochar(ByVal hex As String) As Char
		Return ToChar(ToInt32(hex, 16))
	End Function

	''' <summary>
	''' get a string from the byte-array, up to the first zero byte.
	''' </summary>
	''' <param name="v"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function cstring(ByRef v() As Byte) As String
		Dim idx As Long
		Dim ret As StringBuilder = Nothing

		ret = New StringBuilder()
		idx = 0
		' A buffer with no zero byte ends at its last byte.
		Do While idx < v.Length AndAlso v(CInt(idx)) <> 0
			ret.Append(Chr(v(CInt(idx))))
			idx = idx + 1
		Loop

		Return ret.ToString()
	End Function
#End Region

#Region "string adjust functions"
	''' <summary>
	''' compare two chars.
	''' </summary>
	''' <param name="c1"></param>
	''' <param name="c2"></param>
	''' <param name="carecase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function charsame(ByVal c1 As Char, ByVal c2 As Char, Optional ByVal carecase As Boolean = True) As Boolean
		If carecase Then
			Return c1 = c2
		Else
			Return Char.ToLower(c1) = Char.ToLower(c2)
		End If
	End Function

	''' <summary>
	''' find the minimal-step of from s1 to s2 with dynamic-programming, do not care about blank cost.
	''' </summary>
	''' <typeparam name="t"></typeparam>
	''' <param name="s1"></param>
	''' <param name="s2"></param>
	''' <param name="memstep">the memory that save all transform operation steps.</param>
	''' <returns>return the min-steps that use for transform s1 to s2.</returns>
	''' <remarks></remarks>
	Public Function levenshtein(Of t As IComparable)(ByVal s1() As t, ByVal s2() As t, ByRef memstep(,) As Long) As Long
		_debug.assert(Not s1 Is Nothing AndAlso Not s2 Is Nothing, "s1 or s2 is nothing.")

		Dim i As Long, j As Long
		Dim len1 As Long = CLng(s1.Length)
		Dim len2 As Long = CLng(s2.Length)
		If len1 = 0 OrElse len2 = 0 Then
			levenshtein = len1
			If len2 > levenshtein Then
				levenshtein = len2
			End If
			Exit Function
		End If

		' allocate step array.
		ReDim memstep(CInt(len1), CInt(len2))

		' prepare for first step ready.
		For i = 0 To len1 Step 1
			memstep(CInt(i), 0) = i
		Next

		For i = 0 To len2 Step 1
			memstep(0, CInt(i)) = i
		Next

		For i = 1 To len1
			For j = 1 To len2
				If s1(CInt(i - 1)).CompareTo(s2(CInt(j - 1))) = 0 Then
					memstep(CInt(i), CInt(j)) = min(memstep(CInt(i - 1), CInt(j - 1)), min(memstep(CInt(i - 1), CInt(j)), memstep(CInt(i), CInt(j - 1))) + 1)
				Else
					memstep(CInt(i), CInt(j)) = min(memstep(CInt(i - 1), CInt(j - 1)) + 1, min(memstep(CInt(i - 1), CInt(j)), memstep(CInt(i), CInt(j - 1))) + 1)
				End If
			Next
		Next

		' return LD.
		Return memstep(CInt(len1), CInt(len2))
	End Function

	''' <summary>
	''' find the minimal-step of from s1 to s2 with dynamic-programming, do not care about blank cost.
	''' </summary>
	''' <typeparam name="t"></typeparam>
	''' <param name="s1"></param>
	''' <param name="s2"></param>
	''' <returns>return the min-steps that use for transform s1 to s2.</returns>
	''' <remarks></remarks>
	Public Function levenshtein(Of t As IComparable)(ByVal s1() As t, ByVal s2() As t) As Long
		Dim memstep(,) As Long = Nothing
		Dim step_ As Long

		step_ = levenshtein(s1, s2, memstep)

		ReDim memstep(-1, -1)

		Return step_
	End Function

	''' <summary>
	''' calculate the edit-distance between two strings.
	''' </summary>
	''' <param name="s1"></param>
	''' <param name="s2"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function editdist(ByVal s1 As String, ByVal s2 As String, Optional ByVal carecase As Boolean = True) As Long
		If carecase Then
			Return levenshtein(Of Char)(s1.ToCharArray(), s2.ToCharArray())
		Else
			Return levenshtein(Of Char)(s1.ToLower().ToCharArray(), s2.ToLower().ToCharArray())
		End If
	End Function

	''' <summary>
	''' the distance of two string by length.
	''' </summary>
	''' <param name="s1"></param>
	''' <param name="s2"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function lendist(ByVal s1 As String, ByVal s2 As String) As Long
		Return CLng(abs(strlen(s1) - strlen(s2)))
	End Function

	''' <summary>
	''' count how many times c appears in s.
	''' </summary>
	''' <param name="s"></param>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strchrcount(ByVal s As String, ByVal c As Char) As Long
		Dim count As Long = -1
		Dim idx As Long = -1

		Do
			count = count + 1
			idx = s.IndexOf(c, ToInt32(idx + 1))
		Loop While idx <> -1

		Return count
	End Function

	''' <summary>
	''' count the specify chars count.
	''' </summary>
	''' <param name="s"></param>
	''' <param name="f"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function charsCount(ByVal s As String, ByVal f As String) As Long
		Dim count As Long = 0
		Dim i As Long

		For i = 0 To strlen(s) - 1
			If f.IndexOf(s(CInt(i))) <> -1 Then
				count = count + 1
			End If
		Next

		Return count
	End Function

	''' <summary>
	''' revert string.
	''' </summary>
	''' <param name="str"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function revert(ByRef str As String) As String
		Dim idx As Long
		Dim ret As String = Nothing

		For idx = 0 To strlen(str) - 1
			ret = str(CInt(idx)) & ret
		Next

		Return ret
	End Function

	''' <summary>
	''' combine a array of strings into one string with default seperator.
	''' </summary>
	''' <param name="s"></param>
	''' <param name="seperator"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strcombine(ByVal s() As String, ByVal seperator As String) As String
		_debug.assert(s IsNot Nothing, "s() is nothing")

		Dim ret As String = Nothing
		Dim i As Long
		If s.Length > 0 Then
			For i = 0 To s.Length - 2
				ret += s(CInt(i))
				ret += seperator
			Next

			ret += s(CInt(i))		' last one is not added seperator.
		End If

		Return ret
	End Function

	''' <summary>
	''' get string left-most characters, return nothing if length less than zero.
	''' </summary>
	''' <param name="str"></param>
	''' <param name="length"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strleft(ByVal str As String, ByVal length As Long) As String
		If length > 0 Then
			If strlen(str) > length Then
				Return str.Substring(0, CInt(length))
			Else
				Return str
			End If
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' get string right-most characters, return nothing if length less than 0
	''' </summary>
	''' <param name="str"></param>
	''' <param name="length"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strright(ByVal str As String, ByVal length As Long) As String
		Dim totallen As Long = strlen(str)

		If length <= 0 Then
			Return Nothing
		ElseIf length >= totallen Then
			Return str
		Else
			Return str.Substring(CInt(totallen - length))
		End If
	End Function

	''' <summary>
	''' get mid string from string.
	''' </summary>
	''' <param name="str"></param>
	''' <param name="start"></param>
	''' <param name="len"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strmid(ByVal str As String, ByVal start As Long, Optional ByVal len As Long = -1) As String
		Dim ret As String = Nothing
		Dim slen As Long

		slen = strlen(str)
		If start < 0 Then
			start = 0
		End If

		If len = -1 Then
			len = slen
		End If

		If start >= slen OrElse len <= 0 Then
			ret = Nothing
		ElseIf start + len <= slen Then
			ret = str.Substring(CInt(start), CInt(len))
		ElseIf start + len > slen Then
			ret = strright(str, slen - start)
		End If

		Return ret
	End Function
#End Region

#Region "comparison functions"
	''' <summary>
	''' length of string, nothing string length is zero.
	''' </summary>
	''' <param name="input"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strlen(ByVal input As String) As Long
		If isemptystring(input) Then
			Return 0
		Else
			Return input.Length
		End If
	End Function

	''' <summary>
	''' chars count of StringBuilder.
	''' </summary>
	''' <param name="input"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strlen(ByVal input As StringBuilder) As Long
		If isemptystring(input) Then
			Return 0
		Else
			Return input.Length
		End If
	End Function

	''' <summary>
	''' compare two string from start1 to start1+len1, start2 to start2+len2.
	''' </summary>
	''' <param name="input1"></param>
	''' <param name="start1"></param>
	''' <param name="len1"></param>
	''' <param name="input2"></param>
	''' <param name="start2"></param>
	''' <param name="len2"></param>
	''' <param name="careCase"></param>
	''' <returns> 1 if first greater than second, 0 if equal, -1 if last greater than first.</returns>
	''' <remarks></remarks>
	Public Function strcmp(ByVal input1 As String, ByVal start1 As Long, ByVal len1 As Long, _
			ByVal input2 As String, ByVal start2 As Long, ByVal len2 As Long, _
			Optional ByVal careCase As Boolean = True) As Long
		Dim cmp As Long

		If careCase Then
			cmp = String.Compare(strmid(input1, start1, len1), strmid(input2, start2, len2))
		Else
			cmp = String.Compare(strmid(input1, start1, len1), strmid(input2, start2, len2), True)
		End If

		Return cmp
	End Function

	''' <summary>
	''' compare len chars start from same-left to same-right of two string is same.
	''' </summary>
	''' <param name="input1"></param>
	''' <param name="start1"></param>
	''' <param name="input2"></param>
	''' <param name="start2"></param>
	''' <param name="len"></param>
	''' <param name="careCase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strcmp(ByVal input1 As String, ByVal start1 As Long, _
			ByVal input2 As String, ByVal start2 As Long, ByVal len As Long, _
			Optional ByVal carecase As Boolean = True) As Long
		Return strcmp(input1, start1, len, input2, start2, len, carecase)
	End Function

	''' <summary>
	''' compare len chars start from same-left to same-right of two string is same.
	''' </summary>
	''' <param name="s1"></param>
	''' <param name="s2"></param>
	''' <param name="len"></param>
	''' <param name="carecase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strcmp(ByVal s1 As String, ByVal s2 As String, ByVal len As Long, Optional ByVal carecase As Boolean = True) As Long
		Return strcmp(s1, 0, len, s2, 0, len, carecase)
	End Function

	''' <summary>
	''' compare two string is same.
	''' </summary>
	''' <param name="s1"></param>
	''' <param name="s2"></param>
	''' <param name="carecase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strcmp(ByVal s1 As String, ByVal s2 As String, Optional ByVal carecase As Boolean = True) As Long
		Return strcmp(s1, 0, strlen(s1), s2, 0, strlen(s2), carecase)
	End Function

	''' <summary>
	''' compare two string in StringBuilder.
	''' </summary>
	''' <param name="s1"></param>
	''' <param name="start1"></param>
	''' <param name="len1"></param>
	''' <param name="s2"></param>
	''' <param name="start2"></param>
	''' <param name="len2"></param>
	''' <param name="carecase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strcmp(ByVal s1 As StringBuilder, ByVal start1 As Long, ByVal len1 As Long, _
			ByVal s2 As StringBuilder, ByVal start2 As Long, ByVal len2 As Long, _
			Optional ByVal carecase As Boolean = True) As Long
		On Error Resume Next

		Dim str1 As String = Nothing
		str1 = s1.ToString(CInt(start1), CInt(min(len1, strlen(s1) - start1)))

		Dim str2 As String = Nothing
		str2 = s2.ToString(CInt(start2), CInt(min(len2, strlen(s2) - start2)))

		Return strcmp(str1, 0, len1, str2, 0, len2, carecase)
	End Function

	''' <summary>
	''' compare a String in StringBuilder with another String.
	''' </summary>
	''' <param name="s1"></param>
	''' <param name="start1"></param>
	''' <param name="len1"></param>
	''' <param name="s2"></param>
	''' <param name="start2"></param>
	''' <param name="len2"></param>
	''' <param name="carecase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strcmp(ByVal s1 As StringBuilder, ByVal start1 As Long, ByVal len1 As Long, _
			ByVal s2 As String, ByVal start2 As Long, ByVal len2 As Long, _
			Optional ByVal carecase As Boolean = True) As Long
		On Error Resume Next

		Dim str1 As String = Nothing
		str1 = s1.ToString(CInt(start1), CInt(min(len1, strlen(s1) - start1)))

		Return strcmp(str1, 0, len1, s2, start2, len2, carecase)
	End Function

	''' <summary>
	''' compare a String with a string in StringBuilder.
	''' </summary>
	''' <param name="s1"></param>
	''' <param name="start1"></param>
	''' <param name="len1"></param>
	''' <param name="s2"></param>
	''' <param name="start2"></param>
	''' <param name="len2"></param>
	''' <param name="carecase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strcmp(ByVal s1 As String, ByVal start1 As Long, ByVal len1 As Long, _
			ByVal s2 As StringBuilder, ByVal start2 As Long, ByVal len2 As Long, _
			Optional ByVal carecase As Boolean = True) As Long
		Return -strcmp(s2, start2, len2, s1, start1, len1, carecase)
	End Function

	''' <summary>
	''' compare len strings are same.
	''' </summary>
	''' <param name="input1"></param>
	''' <param name="start1"></param>
	''' <param name="input2"></param>
	''' <param name="start2"></param>
	''' <param name="len"></param>
	''' <param name="careCase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strsame(ByVal input1 As String, ByVal start1 As Long, _
			ByVal input2 As String, ByVal start2 As Long, ByVal len As Long, _
			Optional ByVal careCase As Boolean = True) As Boolean
		If len = 0 Then
			Return True
		End If

		If isemptystring(input1) AndAlso isemptystring(input2) Then
			Return True
		ElseIf isemptystring(input1) OrElse isemptystring(input2) Then
			Return False
		End If

		If start1 >= input1.Length OrElse start2 >= input2.Length Then
			Return False
		End If

		Return strcmp(input1, start1, len, input2, start2, len, careCase) = 0
	End Function

	''' <summary>
	''' compare naturally between strings.
	''' </summary>
	''' <param name="input1"></param>
	''' <param name="start1"></param>
	''' <param name="len1"></param>
	''' <param name="input2"></param>
	''' <param name="start2"></param>
	''' <param name="len2"></param>
	''' <param name="careCase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strsame(ByVal input1 As String, ByVal start1 As Long, ByVal len1 As Long, _
			ByVal input2 As String, ByVal start2 As Long, ByVal len2 As Long, _
			Optional ByVal careCase As Boolean = True) As Boolean
		If len1 <> len2 Then		' have to match thoroughly.
			Return False
		End If

		Return strsame(input1, start1, input2, start2, len1, careCase)
	End Function

	''' <summary>
	''' compare len(include) chars of startes is same.
	''' </summary>
	''' <param name="input1"></param>
	''' <param name="input2"></param>
	''' <param name="len"></param>
	''' <param name="careCase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strsame(ByVal input1 As String, ByVal input2 As String, ByVal len As Long, _
			Optional ByVal careCase As Boolean = True) As Boolean
		Return strsame(input1, 0, input2, 0, len, careCase)
	End Function

	''' <summary>
	''' compare len(include) chars of startes is same.
	''' </summary>
	''' <param name="input1"></param>
	''' <param name="len1"></param>
	''' <param name="input2"></param>
	''' <param name="len2"></param>
	''' <param name="careCase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strsame(ByVal input1 As String, ByVal len1 As Long, _
			ByVal input2 As String, ByVal len2 As Long, _
			Optional ByVal careCase As Boolean = True) As Boolean
		Return strsame(input1, 0, len1, input2, 0, len2, careCase)
	End Function

	''' <summary>
	''' compare wether two string is same.
	''' </summary>
	''' <param name="input1"></param>
	''' <param name="input2"></param>
	''' <param name="careCase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strsame(ByVal input1 As String, ByVal input2 As String, _
			Optional ByVal careCase As Boolean = True) As Boolean
		Return strsame(input1, 0, strlen(input1), input2, 0, strlen(input2), careCase)
	End Function

	''' <summary>
	''' check if string full fit of charcheck function, count for last-pos.
	''' </summary>
	''' <param name="str"></param>
	''' <param name="f"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strcont(ByVal str As String, ByVal f As charCheck) As Boolean
		Dim i As Long = 0
		Dim len As Long = 0

		If Not isemptystring(str) Then
			len = strlen(str)
			For i = 0 To len - 1
				If f(str(CInt(i))) Then Exit For
			Next
		End If

		Return i < len
	End Function

	''' <summary>
	''' find out the 1st appear pos of search in s.
	''' </summary>
	''' <param name="s"></param>
	''' <param name="search"></param>
	''' <param name="carecase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strindexof(ByVal s As String, ByVal search As String, _
			Optional ByVal carecase As Boolean = True) As Long
		If isemptystring(search) Then
			Return 0
		End If

		If isemptystring(s) Then
			Return -1
		End If

		If carecase Then
			Return s.IndexOf(search)
		Else
			Return s.ToLower().IndexOf(search.ToLower())
		End If
	End Function

	''' <summary>
	''' check if s contains the string.
	''' </summary>
	''' <param name="s"></param>
	''' <param name="contains"></param>
	''' <param name="carecase"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strcont(ByVal s As String, ByVal contains As String, _
			Optional ByVal carecase As Boolean = True) As Boolean
		Return strindexof(s, contains, carecase) <> -1
	End Function
#End Region

#Region "replace functions"
	''' <summary>
	''' replace string s at index of str.
	''' </summary>
	''' <param name="str"></param>
	''' <param name="index"></param>
	''' <param name="s"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strrplc(ByRef str As String, ByVal index As Long, ByVal s As String) As Boolean
		If isemptystring(str) Then
			Return False
		End If

		Dim len As Long
		len = strlen(str)
		If len > index Then
			str = strleft(str, index) + s + strmid(str, index + strlen(s))
			Return True
		ElseIf len = index Then
			str = str + s
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' replace string from to to.
	''' </summary>
	''' <param name="s"></param>
	''' <param name="from"></param>
	''' <param name="to"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strrplc(ByRef s As String, ByVal from As String, ByVal [to] As String) As Boolean
		' An empty from is found everywhere, so nothing is replaced.
		If isemptystring(s) OrElse isemptystring(from) Then
			Return False
		End If

		Dim idx As Integer
		Dim fromlen As Integer
		Dim tolen As Integer

		tolen = CInt(strlen([to]))
		fromlen = CInt(strlen(from))

		idx = s.IndexOf(from)
		Do While idx <> -1
			s = strleft(s, idx) + [to] + strmid(s, idx + fromlen)
			idx = idx + tolen
			idx = s.IndexOf(from, idx)
		Loop

		Return True
	End Function

	''' <summary>
	''' repeat string for number of arg-repeat.
	''' </summary>
	''' <param name="str"></param>
	''' <param name="repeat"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strrept(ByVal str As String, ByVal repeat As Long) As String
		Dim ret As String = ""
		Do While repeat > 0
			ret += str
			repeat = repeat - 1
		Loop

		Return ret
	End Function

	''' <summary>
	''' strcat-like string.
	''' </summary>
	''' <param name="dest"></param>
	''' <param name="src"></param>
	''' <returns>concated string.</returns>
	''' <remarks></remarks>
	Public Function strcat(ByRef dest As String, ByVal src As String) As String
		dest = dest + src
		Return dest
	End Function

	''' <summary>
	''' inverse strcat operating.
	''' </summary>
	''' <param name="dest"></param>
	''' <param name="src"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strrcat(ByRef dest As String, ByVal src As String) As String
		dest = src + dest
		Return dest
	End Function

	''' <summary>
	''' strncat-like string.
	''' </summary>
	''' <param name="dest"></param>
	''' <param name="src"></param>
	''' <param name="count"></param>
	''' <returns>new concated string.</returns>
	''' <remarks></remarks>
	Public Delegate Function strcatDelegate(ByRef dest As String, ByVal src As String) As String
	Public Delegate Function strncatDelegate(ByRef dest As String, ByVal src As String, ByVal count As Long) As String
	Public Function strncatImpl(ByRef dest As String, ByVal src As String, ByVal count As Long, ByRef impl As strcatDelegate) As String
		Dim srclen As Long = strlen(src)
		If srclen > 1 Then
			Do While count > 0
				impl(dest, src)
				count = count - 1
			Loop
		ElseIf srclen = 1 Then
			impl(dest, New String(src(0), CInt(count)))
		End If

		Return dest
	End Function

	''' <summary>
	''' 'strcat' n-times.
	''' </summary>
	''' <param name="dest"></param>
	''' <param name="src"></param>
	''' <param name="count"></param>
	''' <returns>return the concated string</returns>
	''' <remarks>will be more efficiency if use repeat strcat</remarks>
	Public Function strncat(ByRef dest As String, ByVal src As String, ByVal count As Long) As String
		Return strncatImpl(dest, src, count, AddressOf strcat)
	End Function

	''' <summary>
	''' 'strrcat' n-times.
	''' </summary>
	''' <param name="dest"></param>
	''' <param name="src"></param>
	''' <param name="count"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strrncat(ByRef dest As String, ByVal src As String, ByVal count As Long) As String
		Return strncatImpl(dest, src, count, AddressOf strrcat)
	End Function

	''' <summary>
	''' fill src to dest until the length of dest is length.
	''' </summary>
	''' <param name="dest"></param>
	''' <param name="src"></param>
	''' <param name="length"></param>
	''' <returns></returns>
	''' <remarks>will use strncat-like string deal.</remarks>
	Public Function strfillImpl(ByRef dest As String, ByVal src As String, ByVal length As Long, ByRef impl As strncatDelegate) As String
		Dim requiredTimes As Long = length - strlen(dest)
		If requiredTimes <> 0 Then
			Dim ln As Long = strlen(src)
			_debug.assert(ln > 0, "src is nothing or emptystring, cannot fill to required length.")
			_debug.assert(requiredTimes >= 0, "dest length is already over length.")
			_debug.assert((requiredTimes / ln) = requiredTimes \ ln, "requiredTimes is not an integer.")
			requiredTimes = CLng(requiredTimes / ln)

			impl(dest, src, requiredTimes)
		End If

		Return dest
	End Function

	''' <summary>
	''' do filling dest by src until length.
	''' </summary>
	''' <param name="dest"></param>
	''' <param name="src"></param>
	''' <param name="length"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strfill(ByRef dest As String, ByVal src As String, ByVal length As Long) As String
		Return strfillImpl(dest, src, length, AddressOf strncat)
	End Function

	''' <summary>
	''' do filling dest by src from end to left.
	''' </summary>
	''' <param name="dest"></param>
	''' <param name="src"></param>
	''' <param name="length"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function strrfill(ByRef dest As String, ByVal src As String, ByVal length As Long) As String
		Return strfillImpl(dest, src, length, AddressOf strrncat)
	End Function
#End Region

#Region "Extend string operations"
	''' <summary>
	''' get char width.
	''' </summary>
	''' <param name="c"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function charwidth(ByRef c As Char) As Byte
		If english.english.isalpha(c) Then
			Return 1
		ElseIf english.sbc.sbc.isalpha(c) Then
			Return 2
		ElseIf CJKShare.CJKShare.isCJKHanzi(c) Then
			Return 2
		ElseIf ismark(c) Then
			' Mark width unknown
			If isasciiextendfit(c) Then
				Return 1
			Else
				Return 2
			End If
		ElseIf isnewline(c) Then
			' newline char takes no width.
			Return 0
		ElseIf isspace(c) Then
			' space char, but should count very often.
			If isasciiextendfit(c) Then
				Return 1
			Else
				Return 2
			End If
		ElseIf isdigit(c) Then
			If isasciiextendfit(c) Then
				Return 1
			Else
				Return 2
			End If
		Else
			' unknown char in current language set.
			Return 3
		End If
	End Function

	''' <summary>
	''' calculate whole string width.
	''' </summary>
	''' <param name="s"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function stringwidth(ByVal s As String) As Long
		Return stringwidth(s, 0, strlen(s))
	End Function

	''' <summary>
	''' calculate string width in field.
	''' </summary>
	''' <param name="s"></param>
	''' <param name="start"></param>
	''' <param name="end"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function stringwidth(ByVal s As String, ByVal start As Long, ByVal [end] As Long) As Long
		Dim w As Long
		Dim len As Long
		Dim i As Long

		If start < 0 Then
			start = 0
		End If

		len = strlen(s)
		If [end] < len Then
			len = [end]
		End If

		For i = start To len - 1
			w = w + charwidth(s(CInt(i)))
		Next

		Return w
	End Function

	''' <summary>
	''' get last lines chars according to line-count and line-width.
	''' </summary>
	''' <param name="s"></param>
	''' <param name="linecount"></param>
	''' <param name="linewidth"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function lastlines(ByVal s As String, ByVal linecount As Long, ByVal linewidth As Long) As String
		Dim len As Integer			' the length of the string.
		Dim nl As Integer
		Dim l As Long				' width of current line.

		len = CInt(strlen(s))

		Do While linecount > 0 AndAlso len > 0
			nl = s.LastIndexOf(ControlChars.Lf, len - 1)

			l = stringwidth(s, nl + 1, len)
			If l = 0 Then
				l = 1
			Else
				l = (l + linewidth - 1) \ linewidth
			End If

			If linecount < l Then
				Exit Do
			End If

			linecount = linecount - l
			len = nl
		Loop

		Return strmid(s, len + 1)
	End Function

#End Region

End Module
