' Owns one UdpClient, created in New and created again by connect after disconnect has closed it.
' Each send first calls Connect to fix the default remote endpoint to the current address and
' port, so a change to either property applies to the next payload. The init message is stored and
' exposed through initMsg and initMsgString, but no code in this class transmits it.
Imports System.Net.Sockets, System.Net
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Sends each payload as one UDP datagram to address:port. connect only makes the socket again
''' after disconnect, and isConnected is always True.
''' </summary>
<Serializable>
Public Class udpDataClientSend
    Implements dChannelSend
    ''' <summary>
    ''' Nothing between disconnect and the next connect. send and disconnect need it set.
    ''' </summary>
    <NonSerialized> Private udpClient As UdpClient
    Private _address As String
    Private _port As Integer
    Public _ctlid As Integer
    Public id As String
    Private _name As String
    Private _initMsg As Byte()
    Private _enabled As Boolean
    Private _loggingEnabled As Boolean
    <NonSerialized> <JsonIgnore> Public log As log4net.ILog

    ''' <summary>Same shape as tcpDataClientSend.New; the socket is created here. An empty id gets a new GUID.</summary>
    Public Sub New(address As String, port As Integer, init As String, name As String, ctlid As Integer, log As log4net.ILog, enabled As Boolean, id As String)
        _address = address
        _port = port
        ' If(init, "") keeps Nothing away from Replace in the initMsgString setter. Unlike the TCP
        ' sender, no sendInitMsg flag is derived here.
        initMsgString = If(init, "")
        _name = name
        _ctlid = ctlid
        Me.log = log
        _enabled = enabled
        Me.id = If(String.IsNullOrEmpty(id), Guid.NewGuid().ToString(), id)
        udpClient = New UdpClient()
    End Sub
    Public ReadOnly Property enabledInt As Integer
        Get
            If enabled Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property

    Public Property enabled As Boolean Implements dChannelSend.enabled
        Get

            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
        End Set
    End Property


    Public ReadOnly Property dataTypeString As String
        Get
            Return System.Enum.GetName(GetType(dataType), dataType.udp).ToUpper
        End Get
    End Property
    Public ReadOnly Property dataType As dataType
        Get
            Return dataType.udp
        End Get
    End Property

    Public Property initMsgString As String Implements dChannelSend.initMsgString
        Get
            Return asciiOctets2String(initMsg)
        End Get
        Set(value As String)
            ' The escaped text sequences backslash-n and backslash-r become LF and CR. The bytes
            ' are stored through the initMsg property into _initMsg.
            Me.initMsg = Encoding.UTF8.GetBytes(value.Replace("\n", Chr(10)).Replace("\r", Chr(13)))
        End Set
    End Property

    Public ReadOnly Property type As dataType Implements dChannelSend.type
        Get
            Return dataType.udp
        End Get
    End Property

    ''' <summary>
    ''' The getter returns True whatever the socket's state, and the setter discards its value.
    ''' </summary>
    Public Property isConnected As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Property address As String Implements dChannelSend.address
        Get
            Return _address
        End Get
        Set(value As String)
            _address = value

        End Set
    End Property

    Public Property port As Integer Implements dChannelSend.port
        Get
            Return _port
        End Get
        Set(value As Integer)

            _port = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the TCP classes, this setter does replace the id.
    ''' </summary>
    Property id1 As String Implements dChannelSend.id
        Get
            Return id
        End Get
        Set(value As String)

            id = value
        End Set
    End Property

    Public Property name As String Implements dChannelSend.name
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property initMsg As Byte() Implements dChannelSend.initMsg
        Get
            Return _initMsg
        End Get
        Set(value As Byte())
            _initMsg = value
        End Set
    End Property

    Public Sub connect() Implements dChannelSend.connect
        ' Calling connect while a socket exists keeps that socket, so repeated connects are
        ' harmless.
        If udpClient Is Nothing Then udpClient = New UdpClient()
    End Sub

    Property ctlid1 As Integer Implements dChannelSend.ctlid
        Get
            Return _ctlid
        End Get
        Set(value As Integer)
            _ctlid = value
        End Set
    End Property

    Public Property loggingEnabled As Boolean Implements dChannelSend.loggingEnabled
        Get
            Return _loggingEnabled
        End Get
        Set(value As Boolean)
            _loggingEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Expects an open socket: a second disconnect without a connect in between finds udpClient set
    ''' to Nothing.
    ''' </summary>
    Public Sub disconnect() Implements dChannelSend.disconnect
        udpClient.Close()
        udpClient = Nothing
    End Sub

    Public Sub send(data() As Byte) Implements dChannelSend.send
        If enabled = True Then
            ' Connect only records the default remote endpoint for UDP, and Send then uses it. For
            ' example, a 4-byte payload goes out as one 4-byte datagram to whatever address and
            ' port hold at the moment of this call.
            udpClient.Connect(address, port)
            udpClient.Send(data, data.Length)
            If (loggingEnabled) Then
                ' The payload is logged as UTF-8 text, whatever its real encoding.
                log.Info("[UDP TX] - " & address & ":" & port & " - " & Encoding.UTF8.GetString(data))
            End If
        End If

    End Sub

End Class
