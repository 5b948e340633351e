' Receives and sends TCP and UDP traffic. tcpServerData listens on a port and hands each accepted
' TcpClient to tcpControlData. tcpClientServer wraps one connected socket and registers it in two
' shared collections keyed by the remote endpoint text. It then runs a BeginRead loop that re-arms
' itself and raises dataReceived with a copy of each chunk. UDPSeverData binds a receiving socket
' to its RX port, passes each datagram to TZDUnit.AddCommand, and sends through a second socket to
' its TX address and port. With Option Compare Text, the string equality used to match endpoint
' keys ignores case.
Option Compare Text

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports log4net
Imports System.Timers
Imports Newtonsoft.Json.Linq

<Serializable()> Public Class tcpClientServer

    Public Shared AllConnectedClients As New Hashtable
    Public Shared AllConnectedClientList As New List(Of tcpClientServer)

    Dim _client As TcpClient
    ''' <summary>
    ''' Receive buffer sized to ReceiveBufferSize and reused by every BeginRead, so handlers are
    ''' given a copy rather than this array.
    ''' </summary>
    Dim data As Byte()
    Public Event dataReceived(ByVal data() As Byte, ByVal length As Integer)
    Public port As Integer
    Public id As String = System.Guid.NewGuid.ToString
    Dim _clientIP As String
    Public log As log4net.ILog
    Public Shared wait_aSec As String = ""


    ''' <summary>
    ''' Registers the connection before queueing the first read. If another instance already holds
    ''' the same remote endpoint text, Hashtable.Add throws, so the list is untouched and no read
    ''' starts.
    ''' </summary>
    Sub New(ByVal client As TcpClient, ByVal port As Integer, ByVal log As ILog)
        Me.log = log
        _client = client
        _clientIP = client.Client.RemoteEndPoint.ToString
        Me.port = port
        SyncLock AllConnectedClientList
            AllConnectedClients.Add(_clientIP, Me)
            AllConnectedClientList.Add(Me)
        End SyncLock
        ReDim data(_client.ReceiveBufferSize - 1)
        _client.GetStream.BeginRead(Me.data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub

    ''' <summary>
    ''' received is attached before the first read is queued, so bytes that arrive at once are not
    ''' raised before the owner listens.
    ''' </summary>
    Sub New(ByVal client As TcpClient, ByVal port As Integer, Optional received As dataReceivedEventHandler = Nothing)
        If received IsNot Nothing Then AddHandler dataReceived, received
        ' This overload sets no logger, so log stays Nothing and the logging in ReceiveMessage and
        ' SendMessage is skipped.
        _client = client
        _clientIP = client.Client.RemoteEndPoint.ToString
        Me.port = port
        SyncLock AllConnectedClientList
            AllConnectedClients.Add(_clientIP, Me)
            AllConnectedClientList.Add(Me)
        End SyncLock
        ReDim data(_client.ReceiveBufferSize - 1)
        _client.GetStream.BeginRead(Me.data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub

    ''' <summary>
    ''' Completion callback for BeginRead. Each successful pass queues the next read at its end, so
    ''' one read at a time is pending per client until the connection ends.
    ''' </summary>
    Public Sub ReceiveMessage(ByVal ar As IAsyncResult)

        Try

            If _client.Connected Then
                Dim bytesRead As Integer
                ' EndRead and the re-arming BeginRead take the same stream lock that SendMessage
                ' holds while writing.
                SyncLock _client.GetStream
                    bytesRead = _client.GetStream.EndRead(ar)
                End SyncLock
                ' Zero bytes means the peer closed. The instance leaves both collections and
                ' _clientIP becomes Nothing, which stop_server checks.
                If bytesRead < 1 Then
                    _client.Close()
                    SyncLock AllConnectedClientList
                        AllConnectedClients.Remove(Me._clientIP)
                        ' Only the first list entry with a matching endpoint is removed.
                        For I = 0 To AllConnectedClientList.Count - 1
                            If AllConnectedClientList(I)._clientIP = Me._clientIP Then
                                AllConnectedClientList.RemoveAt(I)
                                Exit For
                            End If
                        Next
                    End SyncLock
                    Me._clientIP = Nothing
                    Exit Sub
                End If
                Try
                    ' Example: bytesRead = 5 gives a 5-element copy, so the next BeginRead can
                    ' overwrite data while handlers still hold received.
                    Dim received(bytesRead - 1) As Byte
                    Array.Copy(data, received, bytesRead)
                    Dim localEndPoint As IPEndPoint = CType(_client.Client.LocalEndPoint, IPEndPoint)
                    Dim localIP As String = localEndPoint.Address.ToString()
                    Dim localAddress As IPAddress = IPAddress.Parse(localIP)

                    If Me.log IsNot Nothing Then
                        log.Info("[TCP RX]:" & _client.Client.RemoteEndPoint.ToString & " - " & System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(received), 0, bytesRead))
                    End If
                    ' An exception from a handler is swallowed by the inner Try, so the read is
                    ' still re-armed below.
                    RaiseEvent dataReceived(received, bytesRead)
                Catch ex As Exception
                End Try

                SyncLock _client.GetStream
                    ' The loop stops without re-arming once the client reports it is disconnected.
                    If _client.Connected Then _client.GetStream.BeginRead(Me.data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                End SyncLock
            End If
        Catch ex As Exception
            ' A failed read, such as a reset by the peer, ends the client as a zero-byte read does.
            _client.Close()
            SyncLock AllConnectedClientList
                AllConnectedClients.Remove(Me._clientIP)
                AllConnectedClientList.Remove(Me)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' ASCII encoding sends characters outside that range as '?' bytes. Any exception, such as a
    ''' closed or reset socket, is swallowed, so the caller gets no failure signal.
    ''' </summary>
    Public Sub SendMessage(ByVal message As String)
        Try
            Dim stream As NetworkStream
            Dim data() As Byte

            SyncLock _client.GetStream
                stream = _client.GetStream
                data = System.Text.Encoding.ASCII.GetBytes(message)
                If _client.Connected Then
                    If Not log Is Nothing Then log.Info("[TCP TX] - " & _client.Client.RemoteEndPoint.ToString & " - " & System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(data), 0, data.Length))
                    stream.Write(data, 0, data.Length)
                    stream.Flush()
                End If
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Works on the shared collections although it is an instance method. If Close throws for one
    ''' client, only its key removal is skipped and the loop goes on; the list is cleared at the
    ''' end.
    ''' </summary>
    Public Sub purgeConnectedClients()
        SyncLock AllConnectedClientList
            For I = 0 To AllConnectedClientList.Count - 1
                Dim client = AllConnectedClientList(I)
                Try
                    client._client.Close()
                    AllConnectedClients.Remove(client._clientIP)
                Catch ex As Exception

                End Try
            Next
            AllConnectedClientList.Clear()
        End SyncLock
    End Sub
    Public Sub disconnectConnectedClient(ip As String, port As String)
        SyncLock AllConnectedClientList
            For I = AllConnectedClientList.Count - 1 To 0 Step -1
                If AllConnectedClientList(I)._clientIP = ip & ":" & port Then
                    AllConnectedClientList(I)._client.Close()
                    AllConnectedClients.Remove(ip & ":" & port)
                    AllConnectedClientList.RemoveAt(I)
                End If
            Next
        End SyncLock
    End Sub
    Public Sub stop_server()
        _client.Close()
        ' _clientIP is Nothing once the remote side has closed; the client already left then.
        SyncLock AllConnectedClientList
            If Me._clientIP IsNot Nothing Then AllConnectedClients.Remove(Me._clientIP)
        End SyncLock
    End Sub


End Class

''' <summary>
''' State for one TCP listening port. The parameterless constructor leaves Listener and the loggers
''' unset, so only the constructor with a port can listen.
''' </summary>
<Serializable()> Public Class tcpServerData

    Public Port As Integer
    Public Id As String = System.Guid.NewGuid().ToString()
    <NonSerialized()> Private Listener As TcpListener
    <NonSerialized()> Public AllServers As New List(Of tcpServerData)
    <NonSerialized()> Public CancellationTokenSource As New CancellationTokenSource()
    <NonSerialized()> Public Form As TZDUnit
    <NonSerialized()> Public DataLogger As ILog
    <NonSerialized()> Public Log As ILog
    Public StrDescription As String
    <NonSerialized()> Public Client As tcpControlData

    Sub New(ByVal port As Integer, ByVal form As TZDUnit, Optional ByVal guid As String = Nothing)
        Me.Port = port
        Me.Form = form
        ' The logger and file appender are named with the freshly generated Id, because the guid
        ' override comes later. A passed guid therefore changes Id but not these names.
        Log = LogManager.GetLogger("TCPAppender" & Id)
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("TCPAppender" & Id, "INFO")
        Dim appender = Logger4net.CreateFileAppender("TCPAppender_" & Id, AppDomain.CurrentDomain.BaseDirectory & "\logs\tcp\tcpdataserver.log")
        Logger4net.AddAppender2(Log, appender)

        If guid IsNot Nothing Then Me.Id = guid
        Me.StrDescription = "RX: " & port
        ' Binds on every local interface.
        Me.Listener = New TcpListener(IPAddress.Any, port)
        AllServers.Add(Me)
    End Sub

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Returns False instead of throwing when Start fails, for example when the port is already
    ''' bound. It must succeed before ListenStart, because AcceptTcpClientAsync needs a started
    ''' listener.
    ''' </summary>
    Public Function Listen() As Boolean
        Try
            Me.Listener.Start()
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Cancels first so the ListenStart loop will not go round again. Stopping the listener then
    ''' ends the pending accept with an exception that ListenStart catches.
    ''' </summary>
    Public Sub StopListening()
        CancellationTokenSource.Cancel()
        Me.Listener.Stop()
        Me.Listener.Server.Close()
    End Sub

    ''' <summary>
    ''' Fire-and-forget accept loop. Each accepted client is wrapped in a new tcpControlData with
    ''' this server's form, port and log, and Client keeps only the latest one. Any exception ends
    ''' the loop silently, and Finally stops the listener.
    ''' </summary>
    Public Async Sub ListenStart()

        Try
            While (Not Me.CancellationTokenSource.Token.IsCancellationRequested)
                Dim asyncacceptedclient = Await Me.Listener.AcceptTcpClientAsync()

                Me.Client = New tcpControlData(asyncacceptedclient, Form, Port, Log)

            End While
        Catch ex As Exception

        Finally
            Me.Listener.Stop()
        End Try

    End Sub

End Class
''' <summary>
''' Timer that carries a message and an address. InsertTickHandlerData sends msg from it and
''' disposes it after one tick.
''' </summary>
Public Class InsertTimerData
    Inherits System.Timers.Timer
    Public msg As String
    Public theip As String
    Public Sub New(ByVal msg As String, ByVal theip As String)
        Me.msg = msg
        Me.theip = theip

    End Sub

End Class
''' <summary>
''' One UDP endpoint pair: it receives on _RXPORT and sends to _SendAddress:_TXPORT. Enable changes
''' are reported both by broadcast and through SendWebsocketUpdate.
''' </summary>
<Serializable()> Public Class UDPSeverData
    Implements IDisposable
    Private SocketNO As Integer
    ' To detect redundant calls
    Dim disposedValue As Boolean = False

    Public _RXPORT As Integer
    Public _TXPORT As Integer
    Public _SendAddress As String
    Public id As String = System.Guid.NewGuid().ToString()
    Private bytCommand As Byte() = New Byte() {}
    Public ControlID As Integer
    Public Enabled As Boolean = True


    Property Enable As Boolean
        Get
            Return Enabled
        End Get

        Set(ByVal newValue As Boolean)
            ' Only an actual change broadcasts and raises the event. Convert.ToInt32 turns the
            ' flag into 1 or 0, so False yields "...ENABLE=0".
            If newValue <> Enabled Then
                Enabled = newValue
                tcpControl.broadcastmessage("STATUS DELAY_" & TZDUnit.playerid & ".UDPDATAPORT." & ControlID & ".ENABLE=" & Convert.ToInt32(newValue).ToString() & vbCrLf, "")
                Dim jsonobj As JArray = New JArray()
                ' The inner JSON is assembled as text and stored as a string value of "wsudp".
                ' Enable appears in it as "True" or "False".
                jsonobj.Add(New JObject(New JProperty("wsudp", "{""guid"":""" & id & """, ""enabled"":""" & Enable & """}")))
                RaiseEvent SendWebsocketUpdate(jsonobj.ToString())
            End If
        End Set
    End Property

    Public strDescription As String

    <NonSerialized()> Public RemoteIpEndPoint As New IPEndPoint(IPAddress.Any, 0)
    <NonSerialized()> Public datalogger As ILog
    <NonSerialized()> Public log As ILog
    <NonSerialized()> Private udpClient As New UdpClient
    <NonSerialized()> Public TZDUnit As TZDUnit
    <NonSerialized()> Public receivingUdpClient As UdpClient

    <NonSerialized()> Public Event SendWebsocketUpdate As SendWebsocketUpdateEventHandler

    Sub New(ByVal rxport As Integer, ByVal txport As Integer, ByVal txaddress As String, ByVal form As TZDUnit, ByVal controlid As Integer, ByVal enabled As Boolean, Optional ByVal id As String = Nothing)

        If id Is Nothing Then
            Me.id = System.Guid.NewGuid().ToString()
        Else
            Me.id = id
        End If

        Me._RXPORT = rxport
        Me._TXPORT = txport
        Me._SendAddress = txaddress
        Me.TZDUnit = form
        Me.ControlID = controlid
        Me.log = LogManager.GetLogger("UDPAppender" & Me.id)
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("UDPAppender" & Me.id, "INFO")
        Dim appender = Logger4net.CreateFileAppender("UDPAppender_" & Me.id, AppDomain.CurrentDomain.BaseDirectory & "\logs\udp\udpdataserver_" & rxport & "_" & txaddress & "_" & txport & ".log")
        Logger4net.AddAppender2(Me.log, appender)
        If id IsNot Nothing Then Me.id = id
        Me.strDescription = "RX: " & CStr(Me._RXPORT) & " TX: " & txaddress & ":" & CStr(Me._TXPORT)
        ' Enabled starts True, so passing True does nothing here, while False goes through the
        ' setter's broadcast. No SendWebsocketUpdate handler can be attached yet, so that event
        ' reaches no one.
        Me.Enable = enabled
    End Sub
    Sub New()

    End Sub

    ''' <summary>
    ''' Binds a fresh socket to _RXPORT on all interfaces and starts the receive loop.
    ''' </summary>
    Sub Start()
        Try
            Dim localEndPoint = New IPEndPoint(IPAddress.Any, _RXPORT)
            ' start listening for messages; a socket left from an earlier Start is closed first
            If receivingUdpClient IsNot Nothing Then receivingUdpClient.Close()
            receivingUdpClient = New UdpClient()
            ' ReuseAddress with ExclusiveAddressUse off lets another socket bind the same port.
            ' Both must be set before Bind.
            receivingUdpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            receivingUdpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ExclusiveAddressUse, False)
            receivingUdpClient.Client.Bind(localEndPoint)
            ' The socket is passed as state, so OnUdpData keeps receiving on the socket it started
            ' with, even after a later Start replaces receivingUdpClient.
            receivingUdpClient.BeginReceive(AddressOf OnUdpData, receivingUdpClient)
        Catch ex As Exception
            ' After a failed start both clients are closed and set to Nothing, and the failure
            ' is passed on to the caller.
            Dispose()
            Throw
        End Try

    End Sub

    Sub StopListening()

        receivingUdpClient.Close()

    End Sub

    Public Sub SendMsg(ByVal msg As String)
        ' For UDP, Connect only fixes the default destination. Calling it on every send picks up
        ' the current _SendAddress and _TXPORT. The text is sent ASCII-encoded.
        udpClient.Connect(_SendAddress, _TXPORT)
        bytCommand = System.Text.Encoding.ASCII.GetBytes(msg)
        udpClient.Send(bytCommand, bytCommand.Length)

    End Sub
    Public Sub SendBinary(ByVal msg As Byte(), ByVal length As Integer)
        udpClient.Connect(_SendAddress, _TXPORT)
        ' Sends only the first length bytes of msg.
        udpClient.Send(msg, length)

    End Sub

    Public Sub OnUdpData(ByVal result As IAsyncResult)

        Try
            Dim socket = TryCast(result.AsyncState, UdpClient)

            Dim remoteEndPoint = New IPEndPoint(0, 0)

            ' get the actual message and fill out the source
            Dim message As Byte() = socket.EndReceive(result, remoteEndPoint)

            ' The length is the full datagram size, since EndReceive returns exactly one datagram.
            Dim msg = New udpdata(message) With {
                .length = message.Length
            }

            TZDUnit.AddCommand(msg, CommandList.CommandType.UDP, Me)
            ' The next receive is queued only after the packet has been handed to AddCommand.
            socket.BeginReceive(AddressOf OnUdpData, socket)

        Catch ex As Exception
            ' A failed receive or AddCommand does not end the loop; only a closed socket does,
            ' since BeginReceive then throws too.
            Try
                CType(result.AsyncState, UdpClient).BeginReceive(AddressOf OnUdpData, result.AsyncState)
            Catch
            End Try
        End Try

    End Sub

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' disposedValue is set even when disposing is False. After that, a later Dispose no longer
        ' closes the sockets.
        If Not Me.disposedValue Then
            If disposing Then
                Me.Close()
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Each socket is closed and set to Nothing, so a repeated Close does nothing.
    ''' </summary>
    Public Sub Close()
        ' free other state (managed objects).

        If Me.receivingUdpClient IsNot Nothing Then
            Me.receivingUdpClient.Close()
            Me.receivingUdpClient = Nothing
        End If

        If Me.udpClient IsNot Nothing Then
            Me.udpClient.Close()
            Me.udpClient = Nothing
        End If

    End Sub

    Public Delegate Sub SendWebsocketUpdateEventHandler(ByVal str As String)

#End Region

    ''' <summary>
    ''' Appends CRLF to the carried message, then disposes the timer, so it fires at most once here.
    ''' </summary>
    Private Sub InsertTickHandlerData(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim timer As InsertTimerData = sender
        SendMsg(timer.msg & vbCrLf)

        timer.Dispose()

    End Sub


End Class
''' <summary>
''' Settings record for one UDP rx/tx pair, holding the same values as the UDPSeverData constructor
''' arguments. A new GUID is made only when none is given.
''' </summary>
Public Class UDPPairs
    Public _rxport As Integer
    Public _txport As Integer
    Public _txaddress As String
    Public id As String = ""
    Public ControlID As Integer = 0
    Public enabled As Boolean = True

    Sub New(ByVal rxport As Integer, ByVal txport As Integer, ByVal txaddress As String, ByVal controlid As Integer, ByVal enable As Boolean, Optional ByVal guid As String = Nothing)
        If guid Is Nothing Then
            Me.id = System.Guid.NewGuid().ToString()

        Else
            Me.id = guid
        End If

        enabled = enable
        _rxport = rxport
        _txport = txport
        _txaddress = txaddress
        Me.ControlID = controlid
    End Sub


End Class
