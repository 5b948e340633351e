' Outbound TCP connection used as a receiving endpoint. It dials address:port and can send an init
' message once the link is up. Each text block that the TCPConnection delivers is raised as
' dataReceived, re-encoded as UTF-8 bytes. connect clears closeDown and calls StartConnect, which
' drops any old TCPConnection and wires up a new one. On a disconnect or socket error, Execute
' waits 15 seconds and then runs StartConnect again, unless disconnect has set closeDown in the
' meantime. The access-list members throw NotImplementedException on this type.
Imports System.Net.Sockets, System.Net
Imports System.Text
Imports System.Threading.Tasks
Imports Newtonsoft.Json

<Serializable>
Public Class tcpDataClient
    Implements dChannelReceive

    ''' <summary>
    ''' Target endpoint, read and written through the address and port properties. A change takes
    ''' effect only at the next StartConnect.
    ''' </summary>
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
    ''' Set by closeConnect and cleared by connect. The error handlers and Execute check it before
    ''' any reconnect.
    ''' </summary>
    Public closeDown As Boolean
    Private _enabled As Boolean
    Private _loggingEnabled As Boolean
    <NonSerialized> <JsonIgnore> Public log As log4net.ILog

    ''' <summary>Stores the target only; connect starts the link. An empty id gets a new GUID.</summary>
    Public Sub New(address As String, port As Integer, sendInitMsg As Boolean, name As String, ctlid As Integer, log As log4net.ILog, enabled As Boolean, id As String)
        txaddress = address
        txport = port
        Me.sendInitMsg = sendInitMsg
        Me.name = name
        _ctlid = ctlid
        Me.log = log
        _enabled = enabled
        Me.id = If(String.IsNullOrEmpty(id), Guid.NewGuid().ToString(), id)
    End Sub
    Public ReadOnly Property dataTypeString As String
        Get
            Return System.Enum.GetName(GetType(dataType), dataType.tcpclient).ToUpper
        End Get
    End Property
    Public ReadOnly Property type As dataType Implements dChannelReceive.type
        Get
            Return dataType.tcpclient
        End Get
    End Property

    ''' <summary>
    ''' Declared under another name but implements dChannelReceive.dataReceived, so dataChannel's
    ''' AddHandler on the interface event attaches here.
    ''' </summary>
    Public Event dChannelReceive_dataReceived(data() As Byte, length As Integer) Implements dChannelReceive.dataReceived

    Public Property initMsgString As String Implements dChannelReceive.initMsgString
        Get
            Return asciiOctets2String(initMsg)
        End Get
        Set(value As String)
            ' The two-character text sequences backslash-n and backslash-r become real LF and CR
            ' before UTF-8 encoding. For example, "HELLO\r\n" gives 7 bytes ending in 13, 10.
            initMsg = Encoding.UTF8.GetBytes(value.Replace("\n", Chr(10)).Replace("\r", Chr(13)))
        End Set
    End Property


    Public Property isConnected As Boolean Implements dChannelReceive.isConnected
        Get
            Return _connected
        End Get
        Set(value As Boolean)
            _connected = value
        End Set
    End Property

    Public Property address As String Implements dChannelReceive.address
        Get
            Return txaddress
        End Get
        Set(value As String)
            txaddress = value
        End Set
    End Property

    Public Property port As Integer Implements dChannelReceive.port
        Get
            Return txport
        End Get
        Set(value As Integer)
            txport = value
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value, so the id fixed in New cannot be changed through the
    ''' interface.
    ''' </summary>
    Public Property id1 As String Implements dChannelReceive.id
        Get
            Return id
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property name1 As String Implements dChannelReceive.name
        Get
            Return name
        End Get
        Set(value As String)
            name = value
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value. initMsg changes only through the field or through
    ''' initMsgString.
    ''' </summary>
    Public Property initMsg1 As Byte() Implements dChannelReceive.initMsg
        Get
            Return initMsg
        End Get
        Set(value As Byte())

        End Set
    End Property

    Public Property ctlid1 As Integer Implements dChannelReceive.ctlid
        Get
            Return _ctlid
        End Get
        Set(value As Integer)
            _ctlid = value
        End Set
    End Property

    Public Property enabled As Boolean Implements dChannelReceive.enabled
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
    Public Property loggingEnabled As Boolean Implements dChannelReceive.loggingEnabled
        Get
            Return _loggingEnabled
        End Get
        Set(value As Boolean)
            _loggingEnabled = value
        End Set
    End Property


    ''' <summary>
    ''' closeDown is set before Disconnect, so a Disconnected or SockError event raised during the
    ''' close does not schedule a reconnect.
    ''' </summary>
    Public Sub closeConnect()
        closeDown = True
        If tcpCtx IsNot Nothing Then
            tcpCtx.Disconnect()
            tcpCtx = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Any previous TCPConnection is disconnected and disposed before the new one replaces it, so
    ''' this client holds at most one. All handlers are attached before Connect is called, so even
    ''' an early Connected or SockError event reaches them.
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
        ' The connection reports text, which is turned back into UTF-8 bytes here. count is passed
        ' on unchanged as the length.
        AddHandler tcpCtx.DataReceived, Sub(sender, text, count)
                                            RaiseEvent dChannelReceive_dataReceived(Encoding.UTF8.GetBytes(text), count)
                                        End Sub
        tcpCtx.Connect()
    End Sub

    Public Sub sendData(data() As Byte)
        tcpCtx.SendData(data)
    End Sub

    ''' <summary>
    ''' The init message goes out on every successful connect, including each automatic reconnect.
    ''' </summary>
    Public Sub ctxConnected(sender As TCPConnection)
        isConnected = True
        If sendInitMsg Then
            tcpCtx.SendData(initMsg)
        End If
    End Sub


    ''' <summary>
    ''' The Execute task is not awaited, so this handler returns at once and the reconnect happens
    ''' after the delay.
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

    Public Sub connect() Implements dChannelReceive.connect
        closeDown = False
        StartConnect()
    End Sub

    Public Sub disconnect() Implements dChannelReceive.disconnect
        closeConnect()
    End Sub

    ''' <summary>
    ''' tcpCtx is Nothing after disconnect, so send needs an earlier connect. A disabled client
    ''' drops the payload silently.
    ''' </summary>
    Public Sub send(data() As Byte) Implements dChannelReceive.send
        If enabled = True Then
            tcpCtx.SendData(data)
            If (loggingEnabled) Then
                log.Info("[TCP RX] - " & address & ":" & port & " - " & Encoding.UTF8.GetString(data))
            End If
        End If

    End Sub

    Public Sub addACL(acl As accessList) Implements dChannelReceive.addACL
        Throw New NotImplementedException()
    End Sub

    Public Sub removeAcl(acl As accessList) Implements dChannelReceive.removeAcl
        Throw New NotImplementedException()
    End Sub


    Public Property accessList As List(Of accessList) Implements dChannelReceive.accessList
        Get
            Throw New NotImplementedException()

        End Get
        Set(value As List(Of accessList))
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Example: a socket error at time 0 calls StartConnect at about 15 seconds. If disconnect ran
    ''' in between, closeDown is True and nothing happens. If the retry fails too, its own error
    ''' handler schedules the next one.
    ''' </summary>
    Public Async Function Execute(ByVal action As Action, timeoutInMilliseconds As Integer) As Task

        Await Task.Delay(timeoutInMilliseconds)
        If Not closeDown Then
            action() ' run the action

        End If
    End Function
End Class
