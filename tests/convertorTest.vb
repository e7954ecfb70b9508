Imports convertor.convertor

Public Class convertorTest
    <Fact>
    Public Sub integersRoundTripThroughBytes()
        Dim b As bytes = Nothing
        Dim i16 As Int16, i32 As Int32, i64 As Int64
        Check.True(tobytes(CShort(-12345), b))
        Check.Equal(2L, b.size)
        Check.True(toint16(b, i16))
        Check.Equal(CShort(-12345), i16)
        Check.True(tobytes(1, b))
        ' The test expects the low byte first: 1 becomes {1, 0, 0, 0}.
        Check.Equal(New Byte() {1, 0, 0, 0}, b.data)
        Check.True(toint32(b, i32))
        Check.Equal(1, i32)
        Dim a() As Byte = Nothing
        ' MinValue + 7 sets the sign bit and low bits, so all eight bytes must survive the round
        ' trip.
        Check.True(tobyteArray(Int64.MinValue + 7, a))
        Check.True(toint64(a, i64))
        Check.Equal(Int64.MinValue + 7, i64)
    End Sub

    <Fact>
    Public Sub shortBufferIsRefusedAndLeavesTheValue()
        Dim i64 As Int64 = 42
        ' Three bytes are too few for an Int64: toint64 gives False and i64 keeps 42.
        Check.False(toint64(New Byte() {1, 2, 3}, i64))
        Check.Equal(42L, i64)
    End Sub
End Class
