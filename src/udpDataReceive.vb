' Listens for UDP datagrams on a local port and raises dataReceived for each datagram whose sender
' passes the access list. connect binds a fresh UdpClient on all interfaces with address reuse and
' starts one asynchronous receive. OnUdpData completes that receive, checks the sender with
' isPermitted and starts the next receive, so one receive stays pending while the socket is open.
' isPermitted compares the sender's address with each entry's ip under a mask built by maskBytes,
' and an empty access list lets every sender through. Many identity and init-message members
' return fixed values, and their setters throw NotImplementedException.
Option Compare Text

Imports System.Net.Sockets, System.Net
Imports System.Text

<Serializable>
Public Class udpDataReceive
    Implements dChannelReceive

    Private _rxport As Integer
    Public name As String

    Public id As String

    Public _dataType As dataType = dataType.udp
    Public Event dataReceived(data() As Byte, length As Integer) Implements dChannelReceive.dataReceived

    <NonSerialized> Public receivingUdpClient As UdpClient

    Public RemoteIpEndPoint As New IPEndPoint(IPAddress.Any, 0)
    ''' <summary>
    ''' Entries are kept unique by id through addACL. An empty list admits all senders.
    ''' </summary>
    Private _accessList As New List(Of accessList)
    Private _loggingEnabled As Boolean = False

    ''' <summary>
    ''' An empty id gets a new GUID. No socket exists until connect.
    ''' </summary>
    Public Sub New(rxport As Integer, Optional id As String = "")
        If id = "" Then
            Me.id = System.Guid.NewGuid.ToString
        Else
            Me.id = id
        End If
        Me._rxport = rxport
    End Sub


    Public Sub OnUdpData(result As IAsyncResult)
        Try
            Dim socket As UdpClient
            socket = TryCast(result.AsyncState, UdpClient)
            ' EndReceive overwrites this with the sender's address and port. The initial value is
            ' never checked.
            Dim remote As IPEndPoint = New IPEndPoint(0, 0)
            Dim content As Byte() = socket.EndReceive(result, remote)
            If isPermitted(remote.Address) Then
                RaiseEvent dataReceived(content, content.Length)
            End If
            ' Re-arming after each datagram keeps one receive pending. A datagram that fails
            ' the access list still reaches this line.
            socket.BeginReceive(New AsyncCallback(AddressOf OnUdpData), socket)
        Catch ex As Exception
            ' A failed receive or a handler that throws does not stop reception; only a closed
            ' socket does, since BeginReceive then throws too.
            Try
                CType(result.AsyncState, UdpClient).BeginReceive(New AsyncCallback(AddressOf OnUdpData), result.AsyncState)
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Returns True on the first matching entry. An entry is skipped rather than failed when its ip
    ''' is blank or unparsable, when its address family differs from the sender's (4 bytes against
    ''' 16), or when maskBytes rejects its mask.
    ''' </summary>
    Private Function isPermitted(remote As IPAddress) As Boolean
        If _accessList Is Nothing OrElse _accessList.Count = 0 Then
            Return True
        End If
        If remote Is Nothing Then
            Return False
        End If
        ' An IPv4-mapped IPv6 sender is turned into its 4-byte form, so it can match IPv4 entries.
        If remote.IsIPv4MappedToIPv6 Then
            remote = remote.MapToIPv4()
        End If
        Dim rb As Byte() = remote.GetAddressBytes()
        For Each acl As accessList In _accessList
            Dim ip As IPAddress = Nothing
            If acl Is Nothing OrElse String.IsNullOrWhiteSpace(acl.ip) OrElse Not IPAddress.TryParse(acl.ip.Trim(), ip) Then
                Continue For
            End If
            Dim ib As Byte() = ip.GetAddressBytes()
            If ib.Length <> rb.Length Then
                Continue For
            End If
            Dim mb As Byte() = maskBytes(acl.mask, ib.Length)
            If mb Is Nothing Then
                Continue For
            End If
            Dim match As Boolean = True
            For i As Integer = 0 To ib.Length - 1
                ' The entry and the sender are compared byte by byte, with both masked. With a
                ' 24-bit mask the mask bytes are 255, 255, 255, 0, so the first three bytes must
                ' be equal and the last one is ignored.
                If (ib(i) And mb(i)) <> (rb(i) And mb(i)) Then
                    match = False
                    Exit For
                End If
            Next
            If match Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Accepts three mask forms. A blank mask means an exact match, with all bytes 255. A bare
    ''' integer is a prefix length from 0 to length*8. Anything else must parse as an address of the
    ''' same byte length as the entry. Nothing is returned for an out-of-range prefix or a form that
    ''' does not fit, and isPermitted then skips the entry.
    ''' </summary>
    Private Function maskBytes(mask As String, length As Integer) As Byte()
        Dim result(length - 1) As Byte
        If String.IsNullOrWhiteSpace(mask) Then
            For i As Integer = 0 To length - 1
                result(i) = 255
            Next
            Return result
        End If
        mask = mask.Trim()
        Dim bits As Integer
        ' Only a bare number is read as a prefix length. A prefix of 0 gives an all-zero mask that
        ' matches every sender of that family.
        If Not mask.Contains(".") AndAlso Not mask.Contains(":") AndAlso Integer.TryParse(mask, bits) Then
            If bits < 0 OrElse bits > length * 8 Then
                Return Nothing
            End If
            For i As Integer = 0 To length - 1
                ' n is the number of prefix bits that fall in byte i, clamped to the range 0 to 8.
                ' For example, bits = 20 gives n = 8, 8, 4, 0, so the mask bytes are 255, 255,
                ' 240, 0.
                Dim n As Integer = Math.Min(8, Math.Max(0, bits - i * 8))
                ' The And &HFF drops the bits shifted above the low byte, so CByte receives a
                ' value from 0 to 255.
                result(i) = CByte((&HFF << (8 - n)) And &HFF)
            Next
            Return result
        End If
        Dim m As IPAddress = Nothing
        If IPAddress.TryParse(mask, m) Then
            Dim b As Byte() = m.GetAddressBytes()
            ' A dotted IPv4 mask on an IPv6 entry, or the reverse, has the wrong length and is
            ' rejected.
            If b.Length = length Then
                Return b
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Setting the field to Nothing is what connect and the port setter use to tell an open socket
    ''' from a closed one.
    ''' </summary>
    Public Sub closeConnection()
        If receivingUdpClient IsNot Nothing Then
            receivingUdpClient.Close()
            receivingUdpClient = Nothing
        End If
    End Sub

    Public Property port As Integer Implements dChannelReceive.port
        Get
            Return _rxport
        End Get
        Set(value As Integer)
            ' Only a real change of an open socket closes it and binds again on the new port; a
            ' closed one binds the new port on the next connect.
            If Not value = _rxport Then
                _rxport = value
                If receivingUdpClient IsNot Nothing Then
                    receivingUdpClient.Close()
                    receivingUdpClient = Nothing
                    connect()
                End If
            Else
                _rxport = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reports True even before connect and after disconnect.
    ''' </summary>
    Public Property isConnected As Boolean Implements dChannelReceive.isConnected
        Get
            Return True
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property type As dataType Implements dChannelReceive.type
        Get
            Return _dataType
        End Get
    End Property

    ''' <summary>
    ''' Assigning Nothing makes isPermitted admit every sender.
    ''' </summary>
    Public Property accessList As List(Of accessList) Implements dChannelReceive.accessList
        Get
            Return _accessList
        End Get
        Set(value As List(Of accessList))
            _accessList = value
        End Set
    End Property

    Public Property loggingEnabled As Boolean Implements dChannelReceive.loggingEnabled
        Get
            Return _loggingEnabled
        End Get
        Set(value As Boolean)
            _loggingEnabled = value
        End Set
    End Property

    Public Property address As String Implements dChannelReceive.address
        Get
            Return ""
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property name1 As String Implements dChannelReceive.name
        Get
            Return name
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property ctlid As Integer Implements dChannelReceive.ctlid
        Get
            Return 0
        End Get
        Set(value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property initMsg As Byte() Implements dChannelReceive.initMsg
        Get
            Return Encoding.UTF8.GetBytes("")
        End Get
        Set(value As Byte())
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property initMsgString As String Implements dChannelReceive.initMsgString
        Get
            Return ""
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property enabled As Boolean Implements dChannelReceive.enabled
        Get
            Return True
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Property id1 As String Implements dChannelReceive.id
        Get
            Return 0
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Sub connect() Implements dChannelReceive.connect
        ' A socket left from an earlier connect, or from a failed Bind, is closed first.
        closeConnection()
        Dim RxEndPoint As New IPEndPoint(IPAddress.Any, _rxport)
        receivingUdpClient = New UdpClient()
        ' Both options are set before Bind, so other sockets can share the same local port.
        receivingUdpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        receivingUdpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ExclusiveAddressUse, False)
        receivingUdpClient.Client.Bind(RxEndPoint)
        ' The UdpClient itself is passed as the state, so OnUdpData re-arms the socket this
        ' receive was started on.
        receivingUdpClient.BeginReceive(New AsyncCallback(AddressOf OnUdpData), receivingUdpClient)
    End Sub

    Public Sub disconnect() Implements dChannelReceive.disconnect
        closeConnection()
    End Sub

    Public Sub addACL(acl As accessList) Implements dChannelReceive.addACL
        ' Duplicates are found by id. Because of Option Compare Text, ids that differ only in
        ' letter case count as the same, and the later one is ignored.
        If (Me.accessList.Find(Function(x) acl.id = x.id) Is Nothing) Then
            _accessList.Add(acl)
        End If
    End Sub

    Public Sub removeAcl(acl As accessList) Implements dChannelReceive.removeAcl

        ' The id check only decides whether Remove is called. Remove itself looks for this acl in
        ' the list by equality, not by id.
        If (Not Me.accessList.Find(Function(x) acl.id = x.id) Is Nothing) Then
            _accessList.Remove(acl)
        End If
    End Sub

    Public Sub send(data() As Byte) Implements dChannelReceive.send
        Throw New NotImplementedException()
    End Sub


End Class
