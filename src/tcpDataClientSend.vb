' Outbound TCP connection used as a sending endpoint. send writes payloads to address:port over a
' TCPConnection, and the empty DataReceived handler drops anything the peer sends back. The
' constructor builds initMsg from escaped text and sets sendInitMsg when the result is not empty,
' so each connect and reconnect sends that message first. connect builds a fresh TCPConnection,
' and a disconnect or socket error schedules a retry 15 seconds later through Execute. disconnect
' sets closeDown, so any retry still pending does nothing.
Imports System.Net.Sockets, System.Net
Imports System.Text
Imports System.Threading.Tasks
Imports Newtonsoft.Json

<Serializable>
Public Class tcpDataClientSend
    Implements dChannelSend

    Public txport As Integer
    Public txaddress As String
    Public name As String
    Public _ctlid As Integer

    Public id As String
    <NonSerialized> Public tcpCtx As TCPConnection
    Private _connected As Boolean
    Public initMsg() As Byte
    Public sendInitMsg As Boolean

    ''' <summary>
    ''' Once True, scheduled retries are skipped. connect sets it back to False.
    ''' </summary>
    Public closeDown As Boolean
    Private _enabled As Boolean
    Private _loggingEnabled As Boolean
    <NonSerialized> <JsonIgnore> Public log As log4net.ILog

    ''' <summary>
    ''' Stores the target; addSend connects. init is the escaped text of initMsgString and is
    ''' sent on each connect when not empty. An empty id gets a new GUID.
    ''' </summary>
    Public Sub New(address As String, port As Integer, init As String, name As String, ctlid As Integer, log As log4net.ILog, enabled As Boolean, id As String)
        txaddress = address
        txport = port
        ' If(init, "") keeps Nothing away from Replace in the setter. sendInitMsg is then True
        ' only for a non-empty result: "\n" gives one byte and True, while "" gives False.
        initMsgString = If(init, "")
        sendInitMsg = initMsg.Length > 0
        Me.name = name
        _ctlid = ctlid
        Me.log = log
        _enabled = enabled
        Me.id = If(String.IsNullOrEmpty(id), Guid.NewGuid().ToString(), id)
    End Sub
    Public ReadOnly Property dataTypeString As String
        Get
            Return System.Enum.GetName(GetType(dataType), dataType.tcp).ToUpper
        End Get
    End Property
    Public ReadOnly Property type As dataType Implements dChannelSend.type
        Get
            Return dataType.tcp
        End Get
    End Property

    ''' <summary>
    ''' The setter turns the text sequences backslash-n and backslash-r into LF and CR bytes. For
    ''' example, "AT\r" becomes 65, 84, 13.
    ''' </summary>
    Public Property initMsgString As String Implements dChannelSend.initMsgString
        Get
            Return asciiOctets2String(initMsg)
        End Get
        Set(value As String)
            initMsg = Encoding.UTF8.GetBytes(value.Replace("\n", Chr(10)).Replace("\r", Chr(13)))
        End Set
    End Property


    ''' <summary>
    ''' Not part of dChannelSend. It is updated only by the connection's Connected, Disconnected and
    ''' SockError handlers.
    ''' </summary>
    Public Property isConnected As Boolean
        Get
            Return _connected
        End Get
        Set(value As Boolean)
            _connected = value
        End Set
    End Property

    Public Property address As String Implements dChannelSend.address
        Get
            Return txaddress
        End Get
        Set(value As String)
            txaddress = value
        End Set
    End Property

    Public Property port As Integer Implements dChannelSend.port
        Get
            Return txport
        End Get
        Set(value As Integer)
            txport = value
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value, so the id chosen in New stays fixed.
    ''' </summary>
    Public Property id1 As String Implements dChannelSend.id
        Get
            Return id
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property name1 As String Implements dChannelSend.name
        Get
            Return name
        End Get
        Set(value As String)
            name = value
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value. Changing initMsgString is the way to change the message, but
    ''' sendInitMsg is not recomputed when that happens.
    ''' </summary>
    Public Property initMsg1 As Byte() Implements dChannelSend.initMsg
        Get
            Return initMsg
        End Get
        Set(value As Byte())

        End Set
    End Property

    Public Property ctlid1 As Integer Implements dChannelSend.ctlid
        Get
            Return _ctlid
        End Get
        Set(value As Integer)
            _ctlid = value
        End Set
    End Property

    Public Property enabled As Boolean Implements dChannelSend.enabled
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 1 when enabled and 0 otherwise.
    ''' </summary>
    Public ReadOnly Property enabledInt As Integer
        Get
            If enabled Then
                Return 1
            Else
                Return 0
            End If
        End Get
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
    ''' closeDown is set first, so events raised while disconnecting do not trigger a reconnect.
    ''' Clearing tcpCtx makes a later send fail until connect runs again.
    ''' </summary>
    Public Sub closeConnect()
        closeDown = True
        If tcpCtx IsNot Nothing Then
            tcpCtx.Disconnect()
            tcpCtx = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Disposes any earlier connection before creating the next, so repeated retries do not pile up
    ''' contexts. The handlers are attached before Connect is called.
    ''' </summary>
    Public Sub StartConnect()
        If tcpCtx IsNot Nothing Then
            tcpCtx.Disconnect()
            tcpCtx.Dispose()
            tcpCtx = Nothing
        End If
        tcpCtx = New TCPConnection(txaddress, txport)
        AddHandler tcpCtx.Connected, AddressOf ctxConnected
        AddHandler tcpCtx.Disconnected, AddressOf Disconnected
        AddHandler tcpCtx.SockError, AddressOf SocketError
        ' Wired to an empty handler, so replies from the peer are read and then discarded.
        AddHandler tcpCtx.DataReceived, AddressOf DataReceived
        tcpCtx.Connect()
    End Sub

    Public Sub sendData(data() As Byte)
        tcpCtx.SendData(data)
    End Sub

    ''' <summary>
    ''' On every connect, the init message goes out ahead of any payload sent afterwards.
    ''' </summary>
    Public Sub ctxConnected(sender As TCPConnection)
        isConnected = True
        If sendInitMsg Then
            tcpCtx.SendData(initMsg)
        End If
    End Sub

    Public Sub DataReceived(sender As TCPConnection, Data As String, BytesReceived As Int64)

    End Sub

    ''' <summary>
    ''' Execute is not awaited, so the handler returns at once. StartConnect runs 15 seconds later
    ''' unless closeDown has been set by then.
    ''' </summary>
    Public Sub Disconnected(sender As TCPConnection)
        isConnected = False
        If Not closeDown Then
            Execute(AddressOf StartConnect, 15000)
        End If
    End Sub

    Public Sub SocketError(message As String, sender As TCPConnection)
        isConnected = False
        If Not closeDown Then
            Execute(AddressOf StartConnect, 15000)
        End If
    End Sub

    Public Sub connect() Implements dChannelSend.connect
        closeDown = False
        StartConnect()
    End Sub

    Public Sub disconnect() Implements dChannelSend.disconnect
        closeConnect()
    End Sub

    ''' <summary>
    ''' Needs a live tcpCtx, because after disconnect it is Nothing. A disabled sender drops the
    ''' payload without sending or logging.
    ''' </summary>
    Public Sub send(data() As Byte) Implements dChannelSend.send
        If enabled = True Then
            tcpCtx.SendData(data)
            If (loggingEnabled) Then
                log.Info("[TCP TX] - " & address & ":" & port & " - " & Encoding.UTF8.GetString(data))
            End If
        End If

    End Sub

    ' Wait "timeoutInMilliseconds", then run "action" unless the connection is being closed
    Public Async Function Execute(ByVal action As Action, timeoutInMilliseconds As Integer) As Task

        ' Example: an error at time 0 retries at about 15 seconds. Each failed retry raises its
        ' own error and schedules another, until disconnect sets closeDown.
        Await Task.Delay(timeoutInMilliseconds)
        If Not closeDown Then
            action() ' run the action

        End If
    End Function

End Class
