Imports System.Net
Imports System.Net.Sockets
Imports EmberLib.Glow
Imports Newtonsoft.Json.Linq

''' <summary>
''' Ember+ provider: accepts consumers on a TCP port, gives each an EmberClient and its own
''' RegistryProvider, and sends subscribed status leaves. It runs on a raw thread, so nothing here
''' may throw; errors go to TimeZoneDelay.logger.
''' </summary>
Public Class GlowListener
    Implements IDisposable

    ''' <summary>
    ''' Raised by SendClientCount with a compact JSON array whose single "emberplus" item is shaped
    ''' like the one in the /settings output, so web clients can update the connected-client count
    ''' live.
    ''' </summary>
    Public Event WebsocketSend(str As String)
    ''' <summary>
    ''' Re-raised from every consumer's own RegistryProvider, so one handler on the listener
    ''' receives the command paths from all connected consumers.
    ''' </summary>
    Public Event _RaiseCommand(path As Integer())
    ''' <summary>
    ''' Every access to ClientList is made under SyncLock on the list itself. Readers copy it with
    ''' ToList inside the lock and work on the copy outside, so accept, receive and broadcast
    ''' threads never iterate a list that is being changed.
    ''' </summary>
    Public ReadOnly ClientList As New List(Of EmberClient)

    Private _listener As TcpListener
    Private ReadOnly _maxPackageLength As Integer
    Private ReadOnly _delayunits As List(Of TZDUnit)
    Private _disposed As Boolean
    ''' <summary>The service's logger (the same named logger when the service has not set it).</summary>
    Private ReadOnly _log As log4net.ILog = If(TimeZoneDelay.logger, log4net.LogManager.GetLogger("TimeDelayLogger"))

    ''' <summary>
    ''' maxPackageLength sets the size of each consumer's receive buffer. A failure to bind or start
    ''' is only logged, so a busy port leaves an object that accepts nobody instead of an exception.
    ''' </summary>
    Public Sub New(port As Integer, maxPackageLength As Integer, delayunits As List(Of TZDUnit))
        _maxPackageLength = maxPackageLength
        _delayunits = delayunits
        Try
            _listener = New TcpListener(IPAddress.Any, port)
            _listener.Start()
            _listener.BeginAcceptSocket(AddressOf AcceptCallback, Nothing)
        Catch ex As Exception
            _log.Error("Ember+ listener on port " & port & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Wires a new consumer and starts its receive loop, then re-arms the accept in a separate Try.
    ''' A failure while setting up one consumer therefore removes only that consumer and the
    ''' listener keeps accepting.
    ''' </summary>
    Private Sub AcceptCallback(ar As IAsyncResult)
        Dim client As EmberClient = Nothing
        Try
            Dim sock As Socket = _listener.EndAcceptSocket(ar)
            client = New EmberClient(sock)
            Dim provider As New RegistryProvider
            ' Each consumer gets its own provider. Its commands are forwarded through the
            ' listener's _RaiseCommand, so subscribers never handle providers directly.
            AddHandler provider._RaiseCommand, Sub(path As Integer()) RaiseEvent _RaiseCommand(path)
            ' A decoded root from this consumer is handled by its own provider, together with the
            ' shared unit list and the logger.
            AddHandler client.GlowReceived, Sub(c As EmberClient, glow As GlowContainer) provider.ReadGlow(glow, c, _delayunits, _log)
            SyncLock ClientList
                ClientList.Add(client)
            End SyncLock
            _log.Info("Ember+ client connected: " & sock.RemoteEndPoint.ToString)
            SendClientCount()
            ' The buffer is allocated once per consumer and travels with the client in the async
            ' state, so every later receive reuses it.
            Dim buf(_maxPackageLength - 1) As Byte
            sock.BeginReceive(buf, 0, buf.Length, SocketFlags.None, AddressOf ReceiveCallback, Tuple.Create(client, buf))
        Catch ex As Exception
            ' After Dispose the listener is stopped, so EndAcceptSocket throws; the _disposed
            ' check keeps that expected error out of the log.
            If Not _disposed Then _log.Error("Ember+ accept: " & ex.Message)
            If client IsNot Nothing Then RemoveClient(client)
        End Try
        Try
            If Not _disposed Then _listener.BeginAcceptSocket(AddressOf AcceptCallback, Nothing)
        Catch ex As Exception
            If Not _disposed Then _log.Error("Ember+ accept: " & ex.Message)
        End Try
    End Sub

    Private Sub ReceiveCallback(ar As IAsyncResult)
        Dim state = CType(ar.AsyncState, Tuple(Of EmberClient, Byte()))
        Dim client As EmberClient = state.Item1
        Try
            Dim n As Integer = client.Socket.EndReceive(ar)
            ' A read of 0 bytes means the consumer closed the connection.
            If n <= 0 Then
                RemoveClient(client)
                Return
            End If
            client.Read(state.Item2, n)
            ' Re-arms the read with the same state tuple, so the same client and buffer carry into
            ' the next callback.
            client.Socket.BeginReceive(state.Item2, 0, state.Item2.Length, SocketFlags.None, AddressOf ReceiveCallback, state)
        Catch ex As Exception
            RemoveClient(client)
        End Try
    End Sub

    Private Sub RemoveClient(client As EmberClient)
        ' removed is True only for the call that actually took the client out of the list. A
        ' second call, or a call after Dispose has cleared the list, still closes the socket but
        ' does not log again or resend the count.
        Dim removed As Boolean
        SyncLock ClientList
            removed = ClientList.Remove(client)
        End SyncLock
        client.Dispose()
        If removed AndAlso Not _disposed Then
            _log.Info("Ember+ client disconnected")
            SendClientCount()
        End If
    End Sub

    ''' <summary>The same "emberplus" item as /settings (Http.json.vb), with the current client count.</summary>
    Private Sub SendClientCount()
        Try
            Dim n As Integer
            SyncLock ClientList
                n = ClientList.Count
            End SyncLock
            ' With two consumers the sent text is [{"emberplus":"{\"enabled\":\"True\",
            ' ...,\"connectedclients\":2}"}]. The inner object is a string, so the page parses it
            ' a second time.
            Dim msg As New JArray(New JObject(New JProperty("emberplus", "{""enabled"":""" & True & """, ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & n & "}")))
            RaiseEvent WebsocketSend(msg.ToString(Newtonsoft.Json.Formatting.None))
        Catch ex As Exception
            _log.Error("Ember+ websocket: " & ex.Message)
        End Try
    End Sub

    ''' <summary>id is the unit's playerid and control the Status index, as in SubscribedLeaf.</summary>
    Public Sub _BroadcastStatusUpdate(id As Integer, control As Integer, val As Object)
        Try
            ' Booleans become boolean values. Anything else is converted with CStr and sent as a
            ' string.
            Dim gv As GlowValue = If(TypeOf val Is Boolean, New GlowValue(CBool(val)), New GlowValue(CStr(val)))
            Dim clients As List(Of EmberClient)
            SyncLock ClientList
                clients = ClientList.ToList()
            End SyncLock
            For Each client In clients
                ' The subscription list is not locked, so it is copied before searching. Only
                ' consumers subscribed to this unit's playerid and Status index receive the
                ' update.
                If client.subscribedlist.ToList().Exists(Function(x) x.delayunit = id AndAlso x.control = control) Then
                    Dim root As GlowRootElementCollection = GlowRootElementCollection.CreateRoot()
                    ' A fresh root is built for each consumer. The parameter sits under path 1,
                    ' id, 2 with number control + 1, so Status index 0 is sent as number 1.
                    RegistryProvider.Walker.CreateGlowParameter(New RegistryProvider.Item(Nothing, "", False, Nothing), {1, id, 2}, control + 1, 4, root, gv)
                    client.Write(root)
                End If
            Next
        Catch ex As Exception
            _log.Error("Ember+ status update: " & ex.Message)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Set first so the accept callback that Stop triggers neither logs an error nor re-arms
        ' the accept.
        _disposed = True
        Try
            _listener?.Stop()
        Catch ex As Exception
        End Try
        Dim clients As List(Of EmberClient)
        SyncLock ClientList
            ' The list is copied and cleared under the lock, and the clients are disposed outside
            ' it. Any late RemoveClient call then finds nothing to remove.
            clients = ClientList.ToList()
            ClientList.Clear()
        End SyncLock
        For Each client In clients
            client.Dispose()
        Next
    End Sub
End Class
