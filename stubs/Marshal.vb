' Stand-in for the Object overloads of System.Runtime.InteropServices.Marshal's Read/Write
' methods, which Mono does not implement. Packs the value on the byte array in the machine's
' byte order, as the framework does.
Namespace convertor
    ''' <summary>
    ''' Each method here needs ptr to be a Byte array, and any other object fails the DirectCast,
    ''' whereas the framework reads from the object's unmanaged layout.
    ''' </summary>
    Friend NotInheritable Class Marshal
        Public Shared Function ReadByte(ByVal ptr As Object, ByVal ofs As Integer) As Byte
            Return DirectCast(ptr, Byte())(ofs)
        End Function

        Public Shared Function ReadInt16(ByVal ptr As Object, ByVal ofs As Integer) As Int16
            Return BitConverter.ToInt16(DirectCast(ptr, Byte()), ofs)
        End Function

        Public Shared Function ReadInt32(ByVal ptr As Object, ByVal ofs As Integer) As Int32
            Return BitConverter.ToInt32(DirectCast(ptr, Byte()), ofs)
        End Function

        Public Shared Function ReadInt64(ByVal ptr As Object, ByVal ofs As Integer) As Int64
            Return BitConverter.ToInt64(DirectCast(ptr, Byte()), ofs)
        End Function

        Public Shared Sub WriteByte(ByVal ptr As Object, ByVal ofs As Integer, ByVal val As Byte)
            DirectCast(ptr, Byte())(ofs) = val
        End Sub

        Public Shared Sub WriteInt16(ByVal ptr As Object, ByVal ofs As Integer, ByVal val As Int16)
            Array.Copy(BitConverter.GetBytes(val), 0, DirectCast(ptr, Byte()), ofs, 2)
        End Sub

        Public Shared Sub WriteInt32(ByVal ptr As Object, ByVal ofs As Integer, ByVal val As Int32)
            Array.Copy(BitConverter.GetBytes(val), 0, DirectCast(ptr, Byte()), ofs, 4)
        End Sub

        Public Shared Sub WriteInt64(ByVal ptr As Object, ByVal ofs As Integer, ByVal val As Int64)
            Array.Copy(BitConverter.GetBytes(val), 0, DirectCast(ptr, Byte()), ofs, 8)
        End Sub
    End Class
End Namespace
