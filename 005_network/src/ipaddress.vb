''' address and port pair
Public Class ipaddress
    Implements IComparable

    Protected Friend _address As String
    Protected Friend _port As Int32

    ''' <summary>
    ''' Orders by address string first and port second, e.g. ("a", 80) before ("a", 81); obj must be
    ''' an ipaddress or the cast throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Int32 Implements IComparable.CompareTo
        Dim rst As Int32
        Dim other As ipaddress = CType(obj, ipaddress)
        rst = _address.CompareTo(other._address)
        If rst <> 0 Then
            Return rst
        Else
            Return _port.CompareTo(other._port)
        End If
    End Function

    Public Property address() As String
        Get
            Return _address
        End Get
        Set(ByVal value As String)
            ' Addresses are stored in lower case, so host names that differ only in case compare
            ' equal.
            _address = value.ToLower()
        End Set
    End Property

    Public Property port() As Int32
        Get
            Return _port
        End Get
        Set(ByVal value As Int32)
            _port = value
        End Set
    End Property

    Public Sub New()
        _address = Nothing
        _port = 0
    End Sub

    Public Sub New(ByVal newAddress As String, ByVal newPort As Int32)
        ' Passing the properties ByRef makes VB write the results back through their setters, so
        ' the address is lowercased here too.
        _clone.copy(Of String)(address, newAddress)
        _clone.copy(Of Int32)(port, newPort)
    End Sub

    Public Overrides Function GetHashCode() As Int32
        Return _address.GetHashCode() + _port
    End Function

    Public Shared Widening Operator CType(ByVal this As ipaddress) As System.Net.IPEndPoint
        ' Resolves the address through DNS and takes the first entry; on any error the result is
        ' Nothing.
        On Error Resume Next
        Dim rst As System.Net.IPEndPoint = New System.Net.IPEndPoint(System.Net.Dns.GetHostEntry(this._address).AddressList(0), this._port)
        Return rst
    End Operator

    Public Shared Widening Operator CType(ByVal this As System.Net.IPEndPoint) As ipaddress
        Dim rst As ipaddress = New ipaddress()
        ' Parsing and reformatting gives the address's standard text form; this bypasses the
        ' lowercasing setter.
        rst._address = System.Net.IPAddress.Parse(this.Address.ToString()).ToString()
        rst._port = this.Port
        Return rst
    End Operator
End Class
