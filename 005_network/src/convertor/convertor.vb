' Converts values between forms and reports success as a Boolean, with the result placed in a
' ByRef argument. Exceptions in the string, boolean and double conversions become False. Integers
' go to and from the bytes buffer type and Byte arrays: each public overload only chooses the
' matching Marshal read or write method and passes it to one of four generic Impl functions, which
' size the data with [sizeof]. Other members parse strings in a given base, turn numbers or text
' into Boolean, and cast generically, turning a failed cast into a default value.
Imports System.Runtime.InteropServices

Namespace convertor

Public Module convertor

    ''' <summary>
    ''' This signature matches the Marshal.ReadByte, ReadInt16, ReadInt32 and ReadInt64 overloads
    ''' that take an object and an offset, so each of them can be passed with AddressOf.
    ''' </summary>
    Private Delegate Function frombyteReader(Of t)( _
        ByVal ptr As [Object], _
        ByVal offset As Integer) _
        As t

    ''' <summary>
    ''' This signature matches the Marshal.Write overloads that take an object, an offset and a
    ''' value.
    ''' </summary>
    Private Delegate Sub tobytesWriter(Of t)( _
        ByVal ptr As [Object], _
        ByVal start As Integer, _
        ByVal value As t)


    ''' <summary>
    ''' A buffer passed in is cleared and reused, and a Nothing buffer is created, so the caller's
    ''' variable always holds the result afterwards. The size comes from [sizeof] before the write;
    ''' for example, an Int32 gives size 4. The writer places the value at offset 0. The function
    ''' always returns True, and it does not catch an exception from the writer.
    ''' </summary>
    Private Function tobytesImpl(Of t)( _
        ByVal i As t, _
        ByRef b As bytes, _
        ByRef writer As tobytesWriter(Of t)) _
        As Boolean

        If b Is Nothing Then
            b = New bytes
        Else
            b.clear()
        End If

        b.size = [sizeof](Of t)(i)
        writer.Invoke(b.data, 0, i)
        Return True
    End Function

    ''' <summary>
    ''' Each tobytes overload differs only in the Marshal writer it chooses; the Byte version gives
    ''' a one-byte buffer.
    ''' </summary>
    Public Function tobytes( _
        ByVal i As Byte, _
        ByRef b As bytes) As Boolean

        Return tobytesImpl(Of Byte)(i, b, AddressOf [Marshal].WriteByte)
    End Function

    Public Function tobytes( _
        ByVal i As Int16, _
        ByRef b As bytes) As Boolean

        Return tobytesImpl(Of Int16)(i, b, AddressOf [Marshal].WriteInt16)
    End Function

    Public Function tobytes( _
        ByVal i As Int32, _
        ByRef b As bytes) As Boolean

        Return tobytesImpl(Of Int32)(i, b, AddressOf [Marshal].WriteInt32)
    End Function

    Public Function tobytes( _
        ByVal i As Int64, _
        ByRef b As bytes) As Boolean

        Return tobytesImpl(Of Int64)(i, b, AddressOf [Marshal].WriteInt64)
    End Function


    ''' <summary>
    ''' Unlike tobytesImpl, this function never reuses the caller's array: b is always replaced by a
    ''' new array exactly as long as the type.
    ''' </summary>
    Private Function tobyteArrayImpl(Of t)( _
        ByVal i As t, _
        ByRef b As [Byte](), _
        ByRef writer As tobytesWriter(Of t)) _
        As Boolean

        If b IsNot Nothing Then
            b = Nothing
        End If

        ' VB array bounds are inclusive, so the bound is the size minus one; an Int64 gives
        ' indices 0 to 7, which is eight bytes.
        b = New [Byte]([sizeof](Of t)(i) - 1) {}
        writer.Invoke(b, 0, i)
        Return True
    End Function

    Public Function tobyteArray( _
        ByVal i As Byte, _
        ByRef b As [Byte]()) As Boolean

        Return tobyteArrayImpl(Of Byte)(i, b, AddressOf [Marshal].WriteByte)
    End Function

    Public Function tobyteArray( _
        ByVal i As Int16, _
        ByRef b As [Byte]()) As Boolean

        Return tobyteArrayImpl(Of Int16)(i, b, AddressOf [Marshal].WriteInt16)
    End Function

    Public Function tobyteArray( _
        ByVal i As Int32, _
        ByRef b As [Byte]()) As Boolean

        Return tobyteArrayImpl(Of Int32)(i, b, AddressOf [Marshal].WriteInt32)
    End Function

    Public Function tobyteArray( _
        ByVal i As Int64, _
        ByRef b As [Byte]()) As Boolean

        Return tobyteArrayImpl(Of Int64)(i, b, AddressOf [Marshal].WriteInt64)
    End Function


    ''' <summary>
    ''' Reads a t from the start of b. It returns False and leaves o untouched when b is Nothing or
    ''' holds fewer bytes than the type needs. o is given to [sizeof] only for its type, so its
    ''' current value does not matter. Bytes after that size are ignored; for example, a 6-byte
    ''' buffer read as an Int32 uses only the first 4.
    ''' </summary>
    Private Function frombytesImpl(Of t)( _
        ByVal b As bytes, _
        ByRef o As t, _
        ByRef reader As frombyteReader(Of t)) _
        As Boolean

        If b Is Nothing OrElse b.size < [sizeof](Of t)(o) Then
            Return False
        End If

        o = reader.Invoke(b.data, 0)
        Return True
    End Function

    ''' <summary>
    ''' toint8 only forwards to tobyte, so the result is an unsigned Byte in the range 0 to 255.
    ''' </summary>
    Public Function toint8( _
        ByVal b As bytes, _
        ByRef o As [Byte]) As Boolean

        Return tobyte(b, o)
    End Function

    Public Function tobyte( _
        ByVal b As bytes, _
        ByRef o As [Byte]) As Boolean

        Return frombytesImpl(Of Byte)(b, o, AddressOf [Marshal].ReadByte)
    End Function

    Public Function toint16( _
        ByVal b As bytes, _
        ByRef o As Int16) As Boolean

        Return frombytesImpl(Of Int16)(b, o, AddressOf [Marshal].ReadInt16)
    End Function

    Public Function toint32( _
        ByVal b As bytes, _
        ByRef o As Int32) As Boolean

        Return frombytesImpl(Of Int32)(b, o, AddressOf [Marshal].ReadInt32)
    End Function

    Public Function toint64( _
        ByVal b As bytes, _
        ByRef o As Int64) As Boolean

        Return frombytesImpl(Of Int64)(b, o, AddressOf [Marshal].ReadInt64)
    End Function


    ''' <summary>
    ''' Follows the same rules as frombytesImpl, but measures the array's Length instead of the
    ''' buffer's size.
    ''' </summary>
    Private Function frombyteArrayImpl(Of t)( _
        ByVal b As [Byte](), _
        ByRef o As t, _
        ByRef reader As frombyteReader(Of t)) _
        As Boolean

        If b Is Nothing OrElse b.Length < [sizeof](Of t)(o) Then
            Return False
        End If

        o = reader.Invoke(b, 0)
        Return True
    End Function

    Public Function toint8( _
        ByVal b As [Byte](), _
        ByRef o As [Byte]) As Boolean

        Return tobyte(b, o)
    End Function

    Public Function tobyte( _
        ByVal b As [Byte](), _
        ByRef o As [Byte]) As Boolean

        Return frombyteArrayImpl(Of Byte)(b, o, AddressOf [Marshal].ReadByte)
    End Function

    Public Function toint16( _
        ByVal b As [Byte](), _
        ByRef o As Int16) As Boolean

        Return frombyteArrayImpl(Of Int16)(b, o, AddressOf [Marshal].ReadInt16)
    End Function

    Public Function toint32( _
        ByVal b As [Byte](), _
        ByRef o As Int32) As Boolean

        Return frombyteArrayImpl(Of Int32)(b, o, AddressOf [Marshal].ReadInt32)
    End Function

    Public Function toint64( _
        ByVal b As [Byte](), _
        ByRef o As Int64) As Boolean

        Return frombyteArrayImpl(Of Int64)(b, o, AddressOf [Marshal].ReadInt64)
    End Function


    ''' <summary>
    ''' The Convert overloads accept only base 2, 8, 10 or 16. Any other base, an invalid digit or
    ''' an overflow is caught and returned as False, and i is left unchanged.
    ''' </summary>
    Public Function tobyte( _
        ByVal s As String, _
        ByRef i As [Byte], _
        Optional ByVal frombase As Integer = 10) _
        As Boolean

        Try
            i = Convert.ToByte(s, frombase)
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Outside base 10, the digits are read as a raw bit pattern, so "FFFF" in base 16 gives -1
    ''' here instead of overflowing.
    ''' </summary>
    Public Function toint16( _
        ByVal s As String, _
        ByRef i As Int16, _
        Optional ByVal frombase As Integer = 10) _
        As Boolean

        Try
            i = Convert.ToInt16(s, frombase)
        Catch
            Return False
        End Try
        Return True
    End Function

    Public Function toint32( _
        ByVal s As String, _
        ByRef i As Int32, _
        Optional ByVal frombase As Integer = 10) _
        As Boolean

        Try
            i = Convert.ToInt32(s, frombase)
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' In base 10, a leading minus sign fails with an overflow, so "-1" returns False.
    ''' </summary>
    Public Function touint64( _
        ByVal s As String, _
        ByRef i As UInt64, _
        Optional ByVal frombase As Integer = 10) _
        As Boolean

        Try
            i = Convert.ToUInt64(s, frombase)
        Catch
            Return False
        End Try
        Return True
    End Function

    Public Function toint64( _
        ByVal s As String, _
        ByRef i As Int64, _
        Optional ByVal frombase As Integer = 10) _
        As Boolean

        Try
            i = Convert.ToInt64(s, frombase)
        Catch
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Convert.ToBoolean gives True for any nonzero number, so 2 and -1 both give True and only 0
    ''' gives False; the other numeric overloads follow the same rule.
    ''' </summary>
    Public Function toboolean( _
        ByVal i As Int32, _
        ByRef o As [Boolean]) _
        As Boolean

        Try
            o = Convert.ToBoolean(i)
        Catch
            Return False
        End Try
        Return True
    End Function

    Public Function toboolean( _
        ByVal i As UInt32, _
        ByRef o As [Boolean]) _
        As Boolean

        Try
            o = Convert.ToBoolean(i)
        Catch
            Return False
        End Try
        Return True
    End Function

    Public Function toboolean( _
        ByVal i As Int64, _
        ByRef o As [Boolean]) _
        As Boolean

        Try
            o = Convert.ToBoolean(i)
        Catch
            Return False
        End Try
        Return True
    End Function

    Public Function toboolean( _
        ByVal i As UInt64, _
        ByRef o As [Boolean]) _
        As Boolean
        Try
            o = Convert.ToBoolean(i)
        Catch
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Accepts the text True or False in any letter case, ignoring surrounding white space; any
    ''' other text raises FormatException, which is returned here as False.
    ''' </summary>
    Public Function toboolean( _
        ByVal s As String, _
        ByRef i As Boolean) _
        As Boolean

        Try
            i = Convert.ToBoolean(s)
        Catch
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Both trans overloads forward the value and the flag to cast without changing them.
    ''' </summary>
    Public Function trans(Of t, it)( _
        ByVal i As it, _
        Optional ByVal requireAssert As Boolean = False) _
        As t

        Return cast(Of t)(i, requireAssert)
    End Function

    Public Function trans(Of t)( _
        ByVal i As Object, _
        Optional ByVal requireAssert As Boolean = False) _
        As t

        Return cast(Of t)(i, requireAssert)
    End Function

    ''' <summary>
    ''' CType does the conversion. On Error Resume Next turns a failed conversion into the default
    ''' of t, such as Nothing for a class or 0 for Integer, instead of an exception. With
    ''' requireAssert, a Nothing result calls _debug.assert; when t is a value type the result is
    ''' never Nothing, so that check cannot fire.
    ''' </summary>
    Public Function cast(Of t)( _
        ByVal i As Object, _
        Optional ByVal requireAssert As Boolean = False) _
        As t

        On Error Resume Next

        Dim o As t = Nothing
        o = CType(i, t)
        If requireAssert Then _
            _debug.assert(o IsNot Nothing, "cannot convert input to " & GetType(t).Name)
        Return o
    End Function

    ''' <summary>
    ''' The second type argument only fixes the parameter type; the value is boxed to Object when it
    ''' is passed to cast.
    ''' </summary>
    Public Function cast(Of t, it)( _
        ByVal i As it, _
        Optional ByVal requireAssert As Boolean = False) _
        As t

        Return cast(Of t)(i, requireAssert)
    End Function


    Public Function todouble( _
        ByVal s As String, _
        ByRef o As Double) As Boolean

        Try
            o = Convert.ToDouble(s)
        Catch
            Return False
        End Try
        Return True
    End Function
End Module

End Namespace
