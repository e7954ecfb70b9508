' Collects small general helpers used across the program: a conditional chooser, numeric abs, min,
' max and gcd, sleeping, construction through reflection, array copy and fill wrappers over
' System.Array, a byte-size formatter, a random number source and marshal size queries. The
' functions are independent except for a few internal calls: ifelse goes through ifoper, memcpy
' through memmove, and both alloc overloads through the Type-based one. The only state kept
' between calls is the static reseed counter in rnd and the static unit table in
' memorySizeDisplay.
Option Explicit On
Option Strict On
Imports System.Threading


Public Module base
    ''' <summary>
    ''' Both a and b are evaluated by the caller before the choice is made, unlike the If operator,
    ''' so the side effects of both arguments always happen.
    ''' </summary>
    Public Function ifoper(Of t)( _
                        ByVal v As Boolean, _
                        ByVal a As t, _
                        ByVal b As t) _
                        As t
        If v = True Then
            Return a
        Else
            Return b
        End If
    End Function

    Public Function ifelse(Of t)( _
                        ByVal v As Boolean, _
                        ByVal a As t, _
                        ByVal b As t) _
                        As t
        Return ifoper(Of t)(v, a, b)
    End Function

    Public Function abs(ByVal i As Decimal) As Decimal
        ' Works on Decimal, so abs(-2.5) gives 2.5 with no loss of digits.
        If i >= 0 Then
            Return i
        Else
            Return -i
        End If
    End Function

    Public Function min(Of valueT As IComparable)(ByVal first As valueT, ByVal second As valueT) As valueT
        ' On a tie the second argument is returned, so min(3, 3) hands back second; max below does
        ' the same.
        If first.CompareTo(second) < 0 Then
            Return first
        Else
            Return second
        End If
    End Function

    Public Function max(Of valueT As IComparable)(ByVal first As valueT, ByVal second As valueT) As valueT
        If first.CompareTo(second) > 0 Then
            Return first
        Else
            Return second
        End If
    End Function

    Public Sub sleep(Optional ByVal ms As Integer = 1000)
        ' Zero or negative values return at once without calling Thread.Sleep.
        If ms > 0 Then
            Thread.Sleep(ms)
        End If
    End Sub

    Public Sub sleepSeconds(Optional ByVal s As Integer = 1)
        sleep(secondsToMilliseconds(s))
    End Sub

    ''' <summary>
    ''' Builds an instance by invoking the first entry returned by GetConstructors with Nothing for
    ''' every parameter; arrays, a Nothing type and types with no public constructor give Nothing,
    ''' and On Error Resume Next keeps an exception from the constructor from propagating.
    ''' </summary>
    Public Function alloc(ByVal t As System.Type) As Object
        On Error Resume Next 'goto does not work
        alloc = Nothing

        If t IsNot Nothing Then
            If t.IsArray() = True Then
                alloc = Nothing
            Else
                Dim constructor() As System.Reflection.ConstructorInfo = Nothing
                Dim constructorparamemter() As Object = Nothing

                constructor = t.GetConstructors()
                If (constructor IsNot Nothing) AndAlso (constructor.Length > 0) Then
                    ' An upper bound of Length - 1 makes one Nothing slot per parameter; for a
                    ' parameterless constructor this is ReDim (-1), an empty array.
                    ReDim constructorparamemter(constructor(0).GetParameters().Length - 1)

                    alloc = constructor(0).Invoke(constructorparamemter)
                    assert(alloc IsNot Nothing, "allocate of type " & t.FullName & " failed")
                Else
                    alloc = Nothing
                End If
            End If
        Else
            alloc = Nothing
        End If
    End Function
    Public Function alloc(Of valueT)() As valueT
        On Error Resume Next 'goto does not work
        ' Reuses the Type overload and casts the result; a failing cast is skipped by On Error
        ' Resume Next.
        alloc = CType(alloc(GetType(valueT)), valueT)
    End Function

    'memcpy & memmove
    Public Sub swap(Of valueT)(ByRef this As valueT, ByRef that As valueT)
        ' Exchanges the two ByRef variables through a temporary; rnd and gcd use it to put their
        ' arguments in order.
        Dim tmp As valueT = Nothing

        tmp = this
        this = that
        that = tmp
    End Sub

    ''' <summary>
    ''' Scans ins from start up to but not including end; after a full pass the loop variable equals
    ''' end, so the result is True only when a Nothing slot stopped the loop early. If start is not
    ''' below end, the body never runs and the result is False.
    ''' </summary>
    Public Function containNothing(ByVal ins() As Object, ByVal start As Integer, ByVal [end] As Integer) As Boolean
        Dim index As Integer = 0

        For index = start To [end] - 1
            If ins(index) Is Nothing Then
                Exit For
            End If
        Next

        Return (index < [end])
    End Function

    ''' <summary>
    ''' Same scan as containNothing, stopping at the first reader already at end of stream; every
    ''' reader in the range must be non-null because EndOfStream is read on it.
    ''' </summary>
    Public Function containEndOfStream(ByVal readers() As System.IO.StreamReader, ByVal start As Integer, ByVal [end] As Integer) As Boolean
        Dim index As Integer = 0

        For index = start To [end] - 1
            If readers(index).EndOfStream = True Then
                Exit For
            End If
        Next

        Return (index < [end])
    End Function

    Public Function createGUID() As String
        Return System.Guid.NewGuid().ToString()
    End Function

    Public Function inputline(ByVal s As String) As String
        Console.Write(s)
        Return Console.ReadLine()
    End Function

    ''' <summary>
    ''' Divides by 1024 while the value is above 1024 and a larger unit exists, trims the digits
    ''' after the current culture's decimal separator, then appends the unit. Example: 1536 becomes
    ''' 1.5 with index 1, giving 1.5KB {1536} with the default separator pair; exactly 1024 stays
    ''' 1024B because the test is strictly greater; values past TB keep growing in TB.
    ''' </summary>
    Public Function memorySizeDisplay(ByVal input As ULong, Optional ByVal displayOriginalSize As Boolean = True, Optional ByVal originalSizeSeperator As String = "{}") As String
        Dim index As Integer = 0
        Dim tmp As Double = CDbl(input)
        Static units() As String = _
                            New String() {"B", "KB", "MB", "GB", "TB"}

        Do While (tmp > 1024) AndAlso (index < units.Length - 1)
            tmp /= 1024
            index += 1
        Loop
        memorySizeDisplay = Convert.ToString(tmp)

        Dim dotpos As Integer = memorySizeDisplay.IndexOf(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        If dotpos <> -1 Then
            ' Takes dotpos + 3 characters from the left: the integer part, the separator and the
            ' next two characters.
            memorySizeDisplay = strleft(memorySizeDisplay, dotpos + 3) 'left two number after the dot
        End If
        memorySizeDisplay &= units(index)

        If displayOriginalSize = True Then
            ' A separator of two or more characters supplies the opening and closing marks from
            ' its first two characters, a single character is used on both sides, and an empty one
            ' leaves the raw count unwrapped.
            If strlen(originalSizeSeperator) >= 2 Then
                memorySizeDisplay &= " " & originalSizeSeperator(0) & Convert.ToString(input) & originalSizeSeperator(1)
            ElseIf strlen(originalSizeSeperator) = 1 Then
                memorySizeDisplay &= " " & originalSizeSeperator(0) & Convert.ToString(input) & originalSizeSeperator(0)
            Else
                memorySizeDisplay &= " " & Convert.ToString(input)
            End If
        End If
    End Function

    Public Function [sizeof](Of t)() As Integer
        Return [sizeof](GetType(t))
    End Function

    ''' <summary>
    ''' Marshal.SizeOf needs a value with a marshalable layout; any exception, including one for a
    ''' Nothing argument, becomes -1, so callers must test for a negative result.
    ''' </summary>
    Public Function [sizeof](Of t)(ByVal obj As t) As Integer
        Try
            Return Runtime.InteropServices.Marshal.SizeOf(CType(obj, Object))
        Catch
            Return -1
        End Try
    End Function

    Public Function [sizeof](ByVal t As System.Type) As Integer
        Try
            Return Runtime.InteropServices.Marshal.SizeOf(t)
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns a value in [min, max) from Rnd, or its floor when int is True, after swapping min
    ''' and max if they were given in reverse. The static counter starts at 1000, so the first call
    ''' reseeds with Randomize; it then counts up and reseeds on the call after it reaches 1000,
    ''' once per 1001 calls unless forceRandomize asks sooner.
    ''' </summary>
    Public Function rnd(ByVal min As Double, ByVal max As Double, Optional ByVal int As Boolean = False, Optional ByVal forceRandomize As Boolean = False) As Double
        Static rndcount As ULong = 1000 'reRandomize if >= 1000
        Dim tmp As Double = 0.0

        'Randomize
        If (rndcount >= 1000) OrElse (forceRandomize = True) Then
            rndcount = 0
            Randomize()
        Else
            rndcount += CULng(1)
        End If

        'if min > max, swap
        If min > max Then
            swap(Of Double)(min, max)
        End If

        'rnd
        tmp = Microsoft.VisualBasic.Rnd()
        tmp *= (max - min)
        tmp += min

        'set frac to deicaml, add min and return
        If int = True Then
            Return Conversion.Int(tmp)
        Else
            Return tmp
        End If
    End Function

    Public Sub memcpy(ByVal dest As System.Array, ByVal deststart As Integer, ByVal src As System.Array, ByVal srcstart As Integer, ByVal count As Integer)
        memmove(dest, deststart, src, srcstart, count)
    End Sub

    Public Sub memmove(ByVal dest As System.Array, ByVal deststart As Integer, ByVal src As System.Array, ByVal srcstart As Integer, ByVal count As Integer)
        ' Array.Copy behaves as if through a temporary when source and destination overlap, so
        ' memcpy, which forwards here, acts like memmove as well.
        Array.Copy(src, srcstart, dest, deststart, count)
    End Sub

    'memset - Copies the given value into the count elements of dest from start.
    Public Sub memset(ByVal dest As System.Array, ByVal start As Integer, ByVal count As Integer, ByRef src As Object)
        ' Writes the same src reference into each slot from start to start + count - 1; a count of
        ' zero or less writes nothing.
        Dim index As Integer = Nothing

        For index = start To start + count - 1
            dest.SetValue(src, index)
        Next
    End Sub

    'memclr - Resets count elements of dest from start
    Public Sub memclr(ByVal dest As System.Array, ByVal start As Integer, ByVal count As Integer)
        Array.Clear(dest, start, count)
    End Sub

    'gcd - Return the greatest common divisor of a and b - on integer
    ' Euclid algorithm
    Public Function gcd(ByVal a As Long, ByVal b As Long) As Long
        Dim r As Long = Nothing

        ' A zero argument returns the other one, so gcd(0, 7) is 7.
        If a = 0 Then
            Return b
        End If
        If b = 0 Then
            Return a
        End If

        ' Example gcd(12, 18): a is less than b, so they swap to 18 and 12 and the remainder is 6;
        ' then a = 12 and b = 6, the remainder 0 ends the loop, and 6 is returned.
        If a < b Then
            swap(Of Long)(a, b)
        End If

        r = a Mod b
        Do Until r <= 0
            a = b
            b = r
            r = a Mod b
        Loop

        Return b
    End Function

    ''' <summary>
    ''' A Nothing delegate makes reading Method throw, which is caught and answered with a fixed
    ''' marker string instead of an exception.
    ''' </summary>
    Public Function getInvokeMethodName(ByVal invoke As System.Delegate) As String
        Try
            getInvokeMethodName = invoke.Method.Name
        Catch
            getInvokeMethodName = "#CANNOT_GET_INVOKE_NAME#"
        End Try
    End Function
End Module
