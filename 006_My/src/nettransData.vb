' Keeps an ordered list of byte buffers as fields and turns them into a flat byte array and back
' for sending between network nodes. The insert overloads append fields, and generic values are
' stored as the UTF-8 bytes of their string form. The take overloads read a field by index and
' give Nothing or False when the index is out of range. export writes each field as an Int64
' length followed by its bytes, and import reads that layout back, appending to whatever fields
' are already held.
Option Explicit
Imports System.IO
Imports System.Text
Imports System.Convert

'''<summary>
''' class for sending/receiving data between network nodes.
'''</summary>
'''<remarks>
''' the class consists of ordered fields<br/>
''' each field is consist of a buffer and the buffer's size<br/>
''' commonly a field occupies 8+n bytes space in memory<br/>
''' </remarks>
Public Class nettransData
    Implements ICloneable

    ''' <summary>
    ''' Total number of bytes display shows, split evenly among the fields; it also caps the highest
    ''' field index display visits.
    ''' </summary>
    Public Const displayRange As UInt32 = 128
    ''' <summary>
    ''' Byte width of each length prefix in the exported layout; being ReadOnly, it can only be set
    ''' in the constructors.
    ''' </summary>
    Public ReadOnly sizeofInt64 As Int32
    Protected Friend _field As std.vector(Of bytes)

    '''<summary>
    ''' validate the object.<br/>
    ''' to keep the method light, only checks the fields are continuous before the first empty field.
    '''</summary>
    Public Function available() As Boolean
        Dim index As Int64
        For index = 0 To _field.size - 1
            If _field.data(index) Is Nothing Then
                Exit For
            End If
        Next

        ' The loop leaves index below _field.size only if it stopped at a Nothing field, so any
        ' Nothing field makes the object unavailable, while an object with no fields is available.
        If index < _field.size Then
            Return False
        End If
        Return True
    End Function

    '''<summary>
    '''insert buff to last field
    '''</summary>
    '''<param name="values">array to be inserted</param>
    Public Function insert(ByVal values() As bytes,
                           Optional ByVal start As Int64 = 0,
                           Optional ByVal size As Int64 = -1) As Boolean
        Return _field.push_back(values, start, size)
    End Function

    Public Function insert(ByVal value As bytes) As Boolean
        Return _field.push_back(value)
    End Function

    '''<summary>
    ''' insert value to this object
    '''</summary>
    '''<remarks>
    ''' need further encoding testcase
    ''' - no problem on utf8
    ''' - problem on default string encoding
    '''</remarks>
    Public Function insert(Of valueT)(ByVal value As valueT) As Boolean
        ' Converts through the string form, so a value of 42 is stored as the two bytes of the
        ' text "42", and only that text survives a round trip.
        Dim buff As New bytes(encoding.utf8.GetBytes(Convert.ToString(value)))
        Return insert(buff)
    End Function


    Public Function take(ByVal index As Int64, ByRef buff As bytes) As Boolean
        ' Cleared first so that a failed lookup leaves the caller with Nothing rather than an
        ' older buffer.
        buff = Nothing
        If index >= _field.size Or index < 0 Then
            Return False
        End If

        buff = _field.at(index)
        Return True
    End Function
    '''<summary>
    '''take the data of indexed field
    '''</summary>
    Public Function take(ByVal index As Int64) As bytes
        Dim ret As bytes = Nothing
        take(index, ret)
        Return ret
    End Function

    '''<summary>
    '''handle string as special cases.
    '''</summary>
    Public Function take(ByVal index As Int64, ByRef value As Object) As Boolean
        Dim temp As bytes = Nothing
        temp = take(index)
        If temp Is Nothing Then
            Return False
        End If

        ' A field without data still counts as success but leaves value unchanged; otherwise
        ' exactly size bytes are decoded as UTF-8.
        If Not temp.data Is Nothing Then
            Dim valueString As String = encoding.utf8.GetString(temp.data, 0, temp.size)
            value = valueString
        End If
        Return True
    End Function

    Public Function take(Of valueT)(ByVal index As Int64) As valueT
        Dim value As valueT
        value = Nothing
        ' valueT widens only to Object, so this resolves to the Object overload and the field
        ' comes back as its UTF-8 text converted to valueT; a missing field gives the default of
        ' valueT.
        If take(index, value) Then
            Return value
        Else
            Return Nothing
        End If
    End Function

    '''<summary>
    ''' conveninent method to retrieve and set field content
    '''</summary>
    Default Public Property data(Index As Int64) As bytes
        Get
            ' No range check here, unlike take; the index goes straight to the vector.
            Return _field.at(index)
        End Get
        Set(value As bytes)
            _field.[set](index, value)
        End Set
    End Property

    '''<summary>
    ''' export data to buff
    '''</summary>
    Public Function export(ByRef buff() As Byte, ByVal start As Int64, ByRef size As Int64) As Boolean
        ' The first pass sums the space needed: every field takes sizeofInt64 for its length plus
        ' its data, so with sizeofInt64 of 8 a field "abc" and a Nothing field need (8 + 3) + 8 =
        ' 19 bytes.
        size = 0
        Dim index As Int64
        For index = 0 To _field.size - 1
            If _field.at(index) Is Nothing Then
                size += sizeofInt64
            Else
                size += Me._field.at(index).size + sizeofInt64
            End If
        Next
        ' The buffer is created or grown just enough to end at start + size; ReDim Preserve keeps
        ' any bytes the caller already placed before start.
        If buff Is Nothing Then
            ReDim buff(start + size - 1)
        Else
            If buff.Length < (start + size) Then
                ReDim Preserve buff(start + size - 1)
            End If
        End If

        Dim ms As MemoryStream = Nothing
        ' The stream covers only the window of size bytes from start and cannot expand, so the
        ' second pass has to write exactly what the first pass counted; CInt limits both values to
        ' the Int32 range.
        ms = New MemoryStream(buff, CInt(start), CInt(size))
        Dim writer As BinaryWriter = Nothing
        writer = New BinaryWriter(ms, Encoding.UTF8)
        _debug.assert(writer IsNot Nothing, "cannot create BinaryWriter and MemoryStream on buff")

        For index = 0 To _field.size - 1
            If _field.at(index) Is Nothing Then
                ' A Nothing field is written as a bare zero length, so import brings it back as an
                ' empty field rather than Nothing.
                writer.Write(ToInt64(0))
            Else
                writer.Write(_field.at(index).size)
                writer.Write(_field.at(index).data)
            End If
        Next

        _debug.assert(writer.BaseStream.Position = start + size, "writer.BaseStream.Position <> start + size")
        streamhandle.closestream(writer)

        Return True
    End Function

    '''<summary>
    ''' format: fieldsize + (fieldlen + fielddata)*n
    '''</summary>
    Public Function export(ByRef buff() As Byte, ByRef size As Int64) As Boolean
        Return export(buff, 0, size)
    End Function

    '''<summary>
    ''' import data from buff
    '''</summary>
    Public Function import(ByVal buff() As Byte, ByVal start As Int64, ByVal size As Int64) As Boolean
        If buff Is Nothing OrElse start + size > buff.Length Then
            Return False
        End If

        Dim ms As MemoryStream = Nothing
        ms = New MemoryStream(buff, CInt(start), CInt(size))

        Dim Reader As BinaryReader = Nothing
        Reader = New BinaryReader(ms, Encoding.UTF8)
        _debug.assert(Reader IsNot Nothing, "cannot create BinaryReader and MemoryStream on buff")

        ' The size parameter is reused to hold each field's length; the loop ends when readInt64
        ' reports it could not read another length.
        Do While binaryReaderHelper.readInt64(Reader, size, False)
            ' A negative length stops the import with False, and fields read before it stay in the
            ' object.
            If size < 0 Then
                streamhandle.closestream(Reader)
                Return False
            End If
            ' The length is clamped to the bytes left in the window, so a truncated last field is
            ' imported shorter instead of failing.
            insert(New bytes(Reader.ReadBytes(CInt(Math.Min(size, ms.Length - ms.Position)))))
        Loop

        streamhandle.closestream(Reader)
        Return True
    End Function

    '''<summary>
    ''' format: fieldsize + (fieldlen + fielddata)*n
    '''</summary>
    Public Function import(ByVal buff() As Byte) As Boolean
        If buff Is Nothing Then
            Return False
        End If
        Return import(buff, 0, buff.Length)
    End Function

    Public ReadOnly Property fieldCount As Int64
        Get
            Return _field.size
        End Get
    End Property

    Public Sub copy(ByVal value As nettransData)
        _field.clear()
        ' Passing Nothing leaves this object with no fields.
        If Not value Is Nothing Then
            _clone.copy(_field, value._field)
        End If
    End Sub

    Public Sub clone(ByVal value As nettransData)
        copy(value)
    End Sub

    Public Sub New()
        ' Each constructor sets the ReadOnly prefix width, then calls clear, which creates the
        ' field vector the first time.
        sizeofInt64 = base.sizeof(Of Int64)()
        clear()
    End Sub

    Public Sub New(ByVal value As nettransData)
        sizeofInt64 = base.sizeof(Of Int64)()
        clear()
        clone(value)
    End Sub

    Public Sub clear()
        If _field Is Nothing Then
            _field = New std.vector(Of bytes)
        Else
            _field.clear()
        End If
    End Sub

    Public Function display() As String
        Dim ret As String = Nothing
        Dim fieldNow As bytes = Nothing
        Dim index As Int64
        Dim fieldText As String = Nothing
        Dim fieldRange As Int64
        ' Each field gets an equal share of displayRange bytes: with 4 fields each shows at most
        ' 128 \ 4 = 32 bytes, and with 0 or 1 field the whole 128.
        If Me._field.size < 2 Then
            fieldRange = displayRange
        Else
            fieldRange = displayRange \ Me._field.size
        End If

        ret = "{fieldCount}" & _field.size.ToString
        ' Visits indices 0 through the smaller of the last index and displayRange, so at most 129
        ' fields are listed, each as "...|{size}" followed by its text.
        For index = 0 To base.min(_field.size - 1, displayRange)
            fieldNow = take(index)
            ' A Nothing field shows as an empty one, and a field without data has no text.
            If fieldNow Is Nothing Then
                fieldNow = New bytes()
            End If
            If fieldNow.data Is Nothing Then
                fieldText = Nothing
            Else
                ' Only the first fieldRange bytes are decoded, then passed through
                ' _escape.convertString before they are appended.
                _escape.convertString(System.Text.Encoding.UTF8.GetString(fieldNow.data, 0, base.min(fieldNow.size, fieldRange)), fieldText)
            End If

            ret &= "."
            ret &= "."
            ret &= "."
            ret &= "|"
            ret &= "{" & fieldNow.size.ToString & "}" & fieldText
        Next
        Return ret
    End Function

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return New nettransData(Me)
    End Function

    Public Shared Sub unittest()
        Dim testsize As Int32 = 100000
        Dim i As Int32
        Dim d As nettransData = Nothing
        d = New nettransData
        performance.perfCheckPoint(Nothing, "begin")

        ' The inclusive loop inserts testsize + 1 = 100001 fields, which is the count checked
        ' after import.
        For i = 0 To testsize
            d.insert("abc")
        Next
        performance.perfCheckPoint(Nothing, "finish insert " & Convert.ToString(testsize + 1) & " 'abc' to d")
        Dim buff() As Byte = Nothing
        Dim size As Int32
        d.export(buff, size)
        performance.perfCheckPoint(Nothing, "finish export from d")
        d.clear()
        performance.perfCheckPoint(Nothing, "finish d.clear()")
        d.import(buff)
        performance.perfCheckPoint(Nothing, "finish d.import(buff)")
        ' The count matches only because import appends to the object just cleared.
        _debug.assert(testsize + 1 = d.fieldCount, "testsize+1<>d.fieldCount")

        For i = 0 To testsize
            _debug.assert(d.take(Of String)(i) = "abc", "d.take(Of String)(i) <> 'abc'")
        Next

        performance.perfCheckPoint(Nothing, "finish d.take")
    End Sub
End Class
