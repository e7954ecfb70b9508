Imports storoomc.storoom

''' <summary>
''' A caller of the client library: writes two values through a running room, reads them back,
''' lists the keys and seeks one. The room is the one the README starts, on 127.0.0.1:42332.
''' </summary>
Module example
    Function getstoroom(ByRef host As String, ByRef port As Integer, ByRef retrytimes As Long) As Boolean
        host = "127.0.0.1"
        port = 42332
        retrytimes = 3
        Return True
    End Function

    Sub Main()
        storoom.initial(AddressOf getstoroom)
        Dim keys() As String = {"fruit", "color"}
        Dim values() As String = {"apple", "red"}
        For i As Integer = 0 To keys.Length - 1
            Console.WriteLine("write " & keys(i) & ": " & storoom.write(keys(i), New bytes(System.Text.Encoding.UTF8.GetBytes(values(i)))))
        Next
        For Each key As String In keys
            Dim value As bytes = Nothing
            If storoom.read(key, value) Then
                Console.WriteLine("read " & key & " = " & System.Text.Encoding.UTF8.GetString(value.data))
            End If
        Next
        Dim all As std.vector(Of String) = Nothing
        If storoom.list(all) Then
            Console.WriteLine("keys: " & all.ToString(", "))
        End If
        Console.WriteLine("seek fruit: " & storoom.seek("fruit"))
    End Sub
End Module
