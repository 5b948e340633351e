Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Accepts TCP control connections on one port and hands each accepted client to a tcpControl
''' handler along with the delay units, the port and this server's log. A failure to start or to
''' keep accepting raises RaiseFailure and RestartService, while ChangePort and ClearPort cancel the
''' current loop and start a new one.
''' </summary>
Public Class tcpServer

    Public Port As Integer
    Private Listener As TcpListener
    Private CancellationTokenSource As CancellationTokenSource
    Public DelayUnits As List(Of TZDUnit)
    ''' <summary>
    ''' ListenerCount reads this shared list, so it reports a count across all instances rather than
    ''' anything about this server.
    ''' </summary>
    Public Shared AllServers As New List(Of tcpServer)

    Public EPLicence As Licence
    Public DataLogger As log4net.ILog
    Public Log As log4net.ILog
    ''' <summary>
    ''' Id is appended to the logger and appender names, which gives each server instance its own
    ''' logger and its own log file.
    ''' </summary>
    Public Id As String = Guid.NewGuid().ToString()
    Public Event RaiseFailure(Port As Integer)
    Public Event WebsocketSend(Str As String)
    Public Event RestartService()

    Public Sub New(Port As Integer, Units As List(Of TZDUnit))
        Me.Port = Port
        Me.DelayUnits = Units
        Log = log4net.LogManager.GetLogger("TCPControlAppender" & Id)
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("TCPControlAppender" & Id, "INFO")

        ' The file name carries the port and the construction time, so each instance writes a
        ' separate file under logs\tcpcontrol beside the executable.
        Dim tcpcontrolappender = Logger4net.CreateFileAppender("TCPControlAppender_" & Id, AppDomain.CurrentDomain.BaseDirectory() & "\logs\tcpcontrol\tcpcontrolserver_" & Port & "_" & DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") & ".log")

        Logger4net.AddAppender2(Log, tcpcontrolappender)

        ' The listener is bound to every local interface but does not accept anything until Listen
        ' calls Start.
        Listener = New TcpListener(IPAddress.Any, Port)
        ' A fresh token source is made here and again in RestartServer, because a cancelled source
        ' stays cancelled and cannot be reused.
        CancellationTokenSource = New CancellationTokenSource
    End Sub

    ReadOnly Property ListenerCount As Integer
        Get
            Return AllServers.Count
        End Get
    End Property

    ''' <summary>
    ''' The port is stored before ClearPort, so the RestartServer call inside it binds the new port.
    ''' </summary>
    Public Sub ChangePort(Port As Integer)
        Me.Port = Port
        ClearPort()
    End Sub

    Public Sub ClearPort()
        Try
            ' Cancel comes before Stop. Stopping the listener makes the pending accept in Listen
            ' throw, and the already-cancelled token makes that catch skip the failure log and the
            ' RestartService event.
            CancellationTokenSource.Cancel()
            Listener.Stop()

            ' If StopListening already set Listener to Nothing, the Stop call above throws, the
            ' error is logged and no restart follows.
            Listener = Nothing
            RestartServer()
        Catch e As Exception
            Log.Error("[TCP CONTROL] Close Port Failure - " & e.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Listen is an Async Sub and returns to this method at its first Await, so this catch only
    ''' sees errors raised before that point, such as building the listener.
    ''' </summary>
    Public Sub RestartServer()
        Try
            Listener = New TcpListener(IPAddress.Any, Port)
            CancellationTokenSource = New CancellationTokenSource

            Listen()
        Catch e As Exception
            Log.Error("[TCP CONTROL] Restart Port Failure - " & e.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Once Listener is Nothing, further calls do nothing.
    ''' </summary>
    Public Sub StopListening()
        If Listener IsNot Nothing Then
            CancellationTokenSource.Cancel()
            Listener.Stop()
            Listener = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The token is captured once at entry. When RestartServer later replaces
    ''' CancellationTokenSource, this loop keeps watching its own token, and only a cancel of that
    ''' token ends it quietly.
    ''' </summary>
    Public Async Sub Listen()
        Dim token As CancellationToken = CancellationTokenSource.Token

        Try
            ' If Start fails, for example because the port cannot be bound, the server raises both
            ' events and returns without entering the accept loop.
            Listener.Start()
        Catch e As Exception
            Log.Error("[TCP CONTROL] Listener Start Port Failure - " & e.ToString)

            RaiseEvent RaiseFailure(Port)
            RaiseEvent RestartService()
            Return
        End Try


        Try


            ' The token is checked only between accepts. A cancel during the wait takes effect
            ' through the exception thrown when the listener is stopped.
            While Not token.IsCancellationRequested


                Dim client As TcpClient = Await Listener.AcceptTcpClientAsync()

                ' The server keeps no reference to the handler; its only link is the WebsocketSend
                ' handler, which forwards the handler's text through this server's own event.
                Dim handleClient As New tcpControl(client, DelayUnits, Port, Log)
                AddHandler handleClient.WebsocketSend, AddressOf tcpServer_WebsocketSent
                handleClient.Start()

            End While

        Catch e As Exception
            ' A cancelled token marks a deliberate stop, so only an unexpected accept error is
            ' logged and reported.
            If Not token.IsCancellationRequested Then
                Log.Error("[TCP CONTROL] Port Failure - " & e.ToString)

                RaiseEvent RaiseFailure(Port)
            End If
        End Try

        ' A deliberate StopListening/ClearPort cancels the token; only a failure rebuilds the server.
        If Not token.IsCancellationRequested Then RaiseEvent RestartService()
    End Sub

    Private Sub tcpServer_WebsocketSent(Str As String)
        RaiseEvent WebsocketSend(Str)
    End Sub

End Class

''' <summary>
''' Holds one TCP control connection. The constructor registers it in the shared table and list and
''' starts an asynchronous read loop, and each received chunk goes to TZDUnit.AddCommand. A
''' zero-byte read removes the client from both collections, and shared broadcast methods write to
''' every registered client.
''' </summary>
<Serializable()> Public Class tcpControlData

    <NonSerialized()> Public Shared AllConnectedClients As New Hashtable()
    ''' <summary>
    ''' This list is the lock for both shared collections and sets the order in which broadcasts
    ''' reach clients.
    ''' </summary>
    <NonSerialized()> Public Shared AllConnectedClientList As New List(Of tcpControlData)()

    Public messageReceived As String
    Public whoDisconnected As String
    Public whoConnected As String
    Public whologgedin As Boolean
    Public whologgedin_dst As Boolean
    Public whologgedin_src As Boolean
    Public is_crlf As Boolean
    ''' <summary>
    ''' ProcessMessage locks on this shared field, so scheduling delayed messages is serialized
    ''' across all connections.
    ''' </summary>
    Public Shared wait_aSec As String = ""
    Dim _subtoBuild As Boolean = False
    ''' <summary>
    ''' subtoBuild and subtoExit are read by name through reflection when a broadcast passes a
    ''' subclass. A client receives that broadcast only while the named property is True.
    ''' </summary>
    Public Property subtoBuild As Boolean
        Get
            Return _subtoBuild
        End Get
        Set(value As Boolean)
            _subtoBuild = value
        End Set
    End Property
    Private _subtoExit As Boolean = False
    Public Property subtoExit As Boolean
        Get
            Return _subtoExit
        End Get
        Set(value As Boolean)
            _subtoExit = value
        End Set
    End Property

    Private _clientIP As String
    Public port As Integer
    Public id As String = Guid.NewGuid().ToString()

    Public strDescription As String
    <NonSerialized()> Private _client As TcpClient
    ''' <summary>
    ''' A single receive buffer is reused by every BeginRead, which is why ReceiveMessage copies the
    ''' bytes out before starting the next read.
    ''' </summary>
    <NonSerialized()> Private data() As Byte

    <NonSerialized()> Public Shared Event whocon(ByVal whoConnected As String)
    <NonSerialized()> Public Shared Event whodiscon(ByVal whoDisconnected As String)
    <NonSerialized()> Public TZDUnit As TZDUnit
    ''' <summary>
    ''' Keeps a reference to each delay timer created by ProcessMessage.
    ''' </summary>
    <NonSerialized()> Private timerList As New List(Of InsertTimerData)
    <NonSerialized()> Public log As log4net.ILog


    ''' <summary>
    ''' Leaves _client as Nothing. Send calls on such an instance throw inside their Try blocks, and
    ''' the exception is swallowed.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(client As TcpClient, unit As TZDUnit, port As Integer, log As log4net.ILog)

        MyBase.New
        Me.TZDUnit = unit
        Me.log = log
        _client = client
        ' This endpoint text is both the table key and whoConnected, so sender and ip:port
        ' arguments elsewhere must use the same form.
        _clientIP = client.Client.RemoteEndPoint.ToString
        Me.port = port

        ' If Add throws on a duplicate endpoint, the exception leaves the constructor before the
        ' list is changed and before any read starts.
        SyncLock AllConnectedClientList
            AllConnectedClients.Add(_clientIP, Me)
            AllConnectedClientList.Add(Me)
        End SyncLock
        whoConnected = _clientIP
        strDescription = "RX: " & port
        whologgedin = False
        RaiseEvent whocon(whoConnected)


        ' ReDim takes an upper bound, so size minus one gives exactly ReceiveBufferSize bytes; for
        ' example, 8192 gives indices 0 to 8191.
        ReDim data(_client.ReceiveBufferSize - 1)
        ' Each callback starts the next read, so at most one read is pending per connection.
        _client.GetStream().BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub

    Public Sub ReceiveMessage(ByVal ar As IAsyncResult)

        Try
            If _client.Connected Then
                Dim bytesRead As Integer
                ' Locking the stream serializes EndRead and BeginRead with the send methods, which
                ' lock the same stream object.
                SyncLock _client.GetStream()
                    Try
                        bytesRead = _client.GetStream().EndRead(ar)
                    Catch
                        bytesRead = 0 ' a reset connection is closed as the peer's close is
                    End Try
                End SyncLock

                ' A read of zero bytes, or a failed EndRead, means the connection is closed.
                If (bytesRead < 1) Then
                    _client.Close()

                    SyncLock AllConnectedClientList
                        AllConnectedClients.Remove(_clientIP)
                        whoDisconnected = _clientIP

                        ' Only the first entry with this endpoint is removed. Exit For is needed
                        ' because the index range was fixed before RemoveAt shortened the list.
                        For i = 0 To AllConnectedClientList.Count - 1
                            If AllConnectedClientList.Item(i)._clientIP = _clientIP Then
                                AllConnectedClientList.RemoveAt(i)
                                Exit For
                            End If
                        Next
                    End SyncLock

                    ' Clearing the endpoint lets stop_server skip the table removal once this path
                    ' has already run.
                    _clientIP = Nothing
                    RaiseEvent whodiscon(whoDisconnected)

                    Exit Sub
                Else
                    Dim received(bytesRead - 1) As Byte

                    Array.Copy(data, received, bytesRead)
                    Dim sender = _client.Client.RemoteEndPoint.ToString


                    log.Info("[TCP RX]:" & _client.Client.RemoteEndPoint.ToString & " - " & System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(received), 0, bytesRead))
                    Dim tcpinput As New tcpdata With {
                        .data = received,
                        .length = bytesRead,
                        .sender = sender
                    }

                    ' Each chunk is whatever one read returned, so a command can arrive split
                    ' across chunks or several can arrive in one. The connection is passed along
                    ' so the unit can reply to it.
                    TZDUnit.AddCommand(tcpinput, CommandList.CommandType.TCP, Me)

                    SyncLock _client.GetStream()
                        If _client.Connected Then
                            ' The read is restarted only while the socket still reports a
                            ' connection; otherwise the loop stops here.
                            _client.GetStream().BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                        End If
                    End SyncLock

                End If
            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Writes the first length bytes of message, and only while connected.
    ''' </summary>
    Public Sub SendBinary(message As Byte(), length As Integer)
        Try
            SyncLock _client.GetStream()
                Dim netStream As NetworkStream = _client.GetStream()

                If _client.Connected Then
                    netStream.Write(message, 0, length)
                    netStream.Flush()
                End If
            End SyncLock

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Sends to every client except the one whose whoConnected equals sender. Errors are caught per
    ''' client, so one broken peer does not stop delivery to the rest.
    ''' </summary>
    Public Shared Sub broadcastmessage(msg As Byte(), sender As String, Optional subclass As String = "")
        SyncLock AllConnectedClientList

            Try
                For i = 0 To AllConnectedClientList.Count - 1
                    Try
                        Dim x As tcpControlData = AllConnectedClientList.Item(i)
                        If Not x.whoConnected = sender Then
                            ' A subclass that names no property on the client falls through to the
                            ' Else branch and is sent with no subscription filter.
                            If subclass <> "" And Not x.GetType.GetProperty(subclass) Is Nothing Then
                                ' GetValue returns Object, and VB converts it to Boolean here.
                                Dim subscribed As Boolean = x.GetType.GetProperty(subclass).GetValue(x)

                                If subscribed Then
                                    Dim peer As TcpClient = x._client
                                    If (peer.Client.Connected) Then
                                        Dim stream As NetworkStream = peer.GetStream
                                        If stream.CanRead Then
                                            stream.Write(msg, 0, msg.Length)
                                            x.log.Info("[TCP TX] - " & x._client.Client.RemoteEndPoint.ToString & " - " & System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(msg), 0, msg.Length))
                                            stream.Flush()
                                        End If
                                    End If

                                End If
                            Else
                                Dim peer As TcpClient = x._client
                                If (peer.Client.Connected) Then
                                    Dim stream As NetworkStream = peer.GetStream
                                    If stream.CanRead Then
                                        x.log.Info("[TCP TX] - " & x._client.Client.RemoteEndPoint.ToString & " - " & System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(msg), 0, msg.Length))
                                        stream.Write(msg, 0, msg.Length)
                                        stream.Flush()
                                    End If
                                End If
                            End If
                        End If
                    Catch

                    End Try
                Next
            Catch



            End Try

        End SyncLock
    End Sub


    ''' <summary>
    ''' ASCII encoding turns each non-ASCII character into "?".
    ''' </summary>
    Public Sub SendMessage(message As String)
        Try
            SyncLock _client.GetStream()
                Dim netStream As NetworkStream = _client.GetStream()
                Dim data = System.Text.Encoding.ASCII.GetBytes(message)

                If _client.Connected Then
                    netStream.Write(data, 0, data.Length)
                    netStream.Flush()
                End If
            End SyncLock

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Closes every registered client, raises whodiscon for each one and then empties both
    ''' collections in a single lock.
    ''' </summary>
    Public Sub purgeConnected4010Client()
        Dim x As tcpControlData = Nothing
        SyncLock AllConnectedClientList
            For i = 0 To AllConnectedClientList.Count - 1
                x = AllConnectedClientList.Item(i)
                Try
                    x._client.Close()
                    AllConnectedClients.Remove(x._clientIP)
                    whoDisconnected = x._clientIP
                    RaiseEvent whodiscon(whoDisconnected)
                Catch

                End Try
            Next
            AllConnectedClientList.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' ip and port are joined into the same "address:port" text that whoConnected holds. Only the
    ''' first match is closed.
    ''' </summary>
    Public Sub disconnectConnected4010Client(ByVal ip As String, port As String)
        Dim x As tcpControlData = Nothing
        SyncLock AllConnectedClientList
            For i = 0 To AllConnectedClientList.Count - 1
                x = AllConnectedClientList.Item(i)
                If x.whoConnected = ip + ":" + port Then
                    x._client.Close()
                    AllConnectedClients.Remove(ip + ":" + port)
                    AllConnectedClientList.RemoveAt(i)
                    whoDisconnected = x._clientIP
                    RaiseEvent whodiscon(whoDisconnected)
                    Exit For
                End If
            Next
        End SyncLock
    End Sub


    ''' <summary>
    ''' With a delay of zero the line goes out at once to every client, including its sender.
    ''' Otherwise each line gets its own timer set to GetDelayTime, and InsertTickHandlerData
    ''' broadcasts it when the timer elapses.
    ''' </summary>
    Public Sub ProcessMessage(ByVal str As String, theIP As String, ip As String)
        If str <> "" Then

            SyncLock wait_aSec
                If TZDUnit.GetDelayTime = 0 Then
                    broadcastmessage(str & vbCrLf, "")
                    Exit Sub
                End If

                Dim tmr As New InsertTimerData(str, theIP)
                tmr.Interval = TZDUnit.GetDelayTime
                AddHandler tmr.Elapsed, AddressOf InsertTickHandlerData
                tmr.Start()
                timerList.Add(tmr)
            End SyncLock

        End If
    End Sub


    ''' <summary>
    ''' Closing the client first means the read callback may already have unregistered it, so the
    ''' endpoint is read under the lock and may be Nothing.
    ''' </summary>
    Public Sub stop_server()

        _client.Close()

        ' The close can end the pending read, whose close path removes the client and sets _clientIP to Nothing.
        SyncLock AllConnectedClientList
            Dim clientIP = _clientIP
            If clientIP IsNot Nothing Then AllConnectedClients.Remove(clientIP)
            AllConnectedClientList.Remove(Me)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Unlike the byte overload, this one excludes no sender and holds each client's stream lock
    ''' while writing.
    ''' </summary>
    Public Shared Sub broadcastmessage(msg As String, Optional subclass As String = "")
        SyncLock AllConnectedClientList
            For I = 0 To AllConnectedClientList.Count - 1
                Try
                    Dim x As tcpControlData = AllConnectedClientList.Item(I)
                    SyncLock x._client.GetStream()
                        If subclass <> "" And Not x.GetType.GetProperty(subclass) Is Nothing Then
                            Dim subscribed As Boolean = x.GetType.GetProperty(subclass).GetValue(x)

                            If subscribed Then
                                Dim stream As NetworkStream = x._client.GetStream
                                Dim data = Encoding.ASCII.GetBytes(msg)
                                stream.Write(data, 0, data.Length)
                                stream.Flush()
                            End If

                        Else
                            Dim stream As NetworkStream = x._client.GetStream
                            Dim data = Encoding.ASCII.GetBytes(msg)
                            stream.Write(data, 0, data.Length)
                            stream.Flush()
                        End If
                    End SyncLock
                Catch

                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Appends CRLF, broadcasts the delayed line to all clients with no filter and then disposes
    ''' the timer.
    ''' </summary>
    Private Sub InsertTickHandlerData(sender As Object, e As EventArgs)
        Dim x As InsertTimerData = CType(sender, InsertTimerData)
        broadcastmessage(x.msg & vbCrLf)
        x.Dispose()
    End Sub

End Class
