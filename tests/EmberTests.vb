Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports EmberLib
Imports EmberLib.Glow

Public Class EmberTests

    ''' <summary>
    ''' Every TZDUnit built here logs through this logger.
    ''' </summary>
    Private Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger("EmberTests")

    ''' <summary>
    ''' It polls every 20 ms and returns False on timeout instead of failing; callers assert the
    ''' result.
    ''' </summary>
    Private Shared Function WaitFor(cond As Func(Of Boolean), Optional ms As Integer = 3000) As Boolean
        Dim sw = Stopwatch.StartNew()
        While Not cond()
            If sw.ElapsedMilliseconds > ms Then Return False
            Thread.Sleep(20)
        End While
        Return True
    End Function

    ''' <summary>Port 9000 is fixed by the service; another run may hold it for a while.</summary>
    Private Shared Sub WaitPort9000Free()
        ' Starting and stopping a listener on 9000 shows the port is free at that moment; a
        ' SocketException means it is still held. The result is not checked, so after 30 s the
        ' test goes on regardless.
        WaitFor(Function()
                    Try
                        Dim probe As New TcpListener(IPAddress.Any, 9000)
                        probe.Start() : probe.Stop()
                        Return True
                    Catch ex As SocketException
                        Return False
                    End Try
                End Function, 30000)
    End Sub

    Private Shared Function NewUnit(pid As Integer) As TZDUnit
        ' Default settings are used with pid as the unit id. The name "Unit" plus pid is the
        ' identifier the directory test expects, for example "Unit7".
        Return New TZDUnit(New TZDUnitSettings, log, pid, Nothing, Nothing) With {
            .TZDUnitName = "Unit" & pid, .EPLicence = New Licence With {.isValid = True}}
    End Function

    Private Shared Function Connect(port As Integer) As TcpClient
        Dim c As New TcpClient()
        c.Connect(IPAddress.Loopback, port)
        Return c
    End Function

    ' StartEmberPlus again (a restart) disposes the old listener, binds 9000 anew and keeps useEmberPlus.
    <Fact>
    Public Sub ServiceListenerCountsClientsAndRestartsOnPort9000()
        ' After the first start the client count must follow connects and closes. After a second
        ' start the old listener's list must be empty, and new clients count on the new one.
        WaitPort9000Free()
        Dim svc As New TimeZoneDelay
        Dim a As TcpClient = Nothing, b As TcpClient = Nothing, c As TcpClient = Nothing
        Try
            svc.StartEmberPlus()
            a = Connect(9000) : b = Connect(9000)
            ' Accepts happen asynchronously, so the count is waited for rather than read at once.
            Assert.True(WaitFor(Function() svc.emberplus.ClientList.Count = 2))
            b.Close()
            Assert.True(WaitFor(Function() svc.emberplus.ClientList.Count = 1))
            Dim first = svc.emberplus
            ' The restart happens while client a is still connected.
            svc.StartEmberPlus()
            Assert.True(svc.useEmberPlus)
            Assert.Empty(first.ClientList)
            c = Connect(9000)
            Assert.True(WaitFor(Function() svc.emberplus.ClientList.Count = 1))
        Finally
            svc.StopEmberPlus()
            For Each t In {a, b, c}
                t?.Close()
            Next
        End Try
    End Sub

    Private Shared Function Command(cmd As Integer, path As Integer()) As GlowRootElementCollection
        ' An empty path puts the command directly under the root. Otherwise it goes inside a
        ' qualified node at that path; for example, Command(32, {1, 7}) gives root, then node 1.7,
        ' then the command.
        Dim root = GlowRootElementCollection.CreateRoot()
        If path.Length = 0 Then
            root.Insert(New GlowCommand(cmd))
        Else
            Dim node As New GlowQualifiedNode(path)
            node.EnsureChildren().Insert(New GlowCommand(cmd))
            root.Insert(node)
        End If
        Return root
    End Function

    ''' <summary>The node or parameter with that number among the children of parent (first match).</summary>
    Private Shared Function Child(parent As GlowContainer, number As Integer) As GlowContainer
        ' For a node the search runs over its Children; otherwise parent itself is iterated, as
        ' with a root collection. Elements that are neither node nor parameter give Nothing and
        ' never match, and First throws if no child matches.
        Dim kids = If(TypeOf parent Is GlowNodeBase, CType(parent, GlowNodeBase).Children, parent)
        Return kids.OfType(Of GlowContainer).First(Function(x) If(TryCast(x, GlowNode)?.Number, TryCast(x, GlowParameter)?.Number) = number)
    End Function

    <Fact>
    Public Sub ConsumerBrowsesSetsAndSubscribesThroughListener()
        Dim port As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        ' The probe only finds a free port number; it is stopped so GlowListener can bind that
        ' number.
        probe.Start() : port = CType(probe.LocalEndpoint, IPEndPoint).Port : probe.Stop()
        Dim unit = NewUnit(7)
        ' Two units are given. Unit 7 is the one browsed and set, and unit 3 shows that updates
        ' for another unit do not reach a unit-7 subscriber.
        Dim listener As New GlowListener(port, 1024, New List(Of TZDUnit) From {NewUnit(3), unit})
        Dim raised As New List(Of Integer())
        Dim sentCount As String = Nothing
        ' raised records the path of each set, and sentCount keeps the last websocket message.
        AddHandler listener._RaiseCommand, Sub(p) raised.Add(p)
        AddHandler listener.WebsocketSend, Sub(m) sentCount = m
        Dim tcp = Connect(port)
        Try
            ' This waits for both the registered client and the websocket message that reports the
            ' count.
            Assert.True(WaitFor(Function() listener.ClientList.Count = 1 AndAlso sentCount IsNot Nothing))
            ' The "emberplus" item of /settings, sent as a websocket message.
            Dim item = Newtonsoft.Json.Linq.JObject.Parse(Newtonsoft.Json.Linq.JArray.Parse(sentCount)(0)("emberplus").ToString)
            Assert.Equal(1, CInt(item("connectedclients")))
            ' Tests call Receive on the server-side client directly with Glow trees and inspect
            ' LastWritten. This avoids encoding or decoding the TCP stream.
            Dim client = listener.ClientList(0)

            ' GetDirectory at each depth: root, units, Controls/Status, leaves.
            client.Receive(Command(32, {}))
            Assert.Equal("DordaTro TZDS", CType(Child(client.LastWritten, 1), GlowNode).Identifier)
            client.Receive(Command(32, {1}))
            Assert.Equal("Unit7", CType(Child(Child(client.LastWritten, 1), 7), GlowNode).Identifier)
            client.Receive(Command(32, {1, 7}))
            Assert.Equal("Status", CType(Child(Child(Child(client.LastWritten, 1), 7), 2), GlowNode).Identifier)
            client.Receive(Command(32, {1, 7, 1}))
            Dim controls = Child(Child(Child(client.LastWritten, 1), 7), 1)
            Assert.Equal("pulse1", CType(Child(controls, 2), GlowParameter).Description)
            Assert.Equal("delaytime", CType(Child(controls, 22), GlowParameter).Description)
            ' Controls and Status once each under the unit.
            Assert.Equal({1, 2}, CType(Child(Child(client.LastWritten, 1), 7), GlowNode).Children.OfType(Of GlowNode).Select(Function(n) n.Number))
            client.Receive(Command(32, {1, 7, 2}))
            Assert.Equal("pulse1", CType(Child(Child(Child(Child(client.LastWritten, 1), 7), 2), 2), GlowParameter).Description)
            ' Browsing Status after Controls must not add a second copy of either node under the
            ' unit.
            Assert.Equal({1, 2}, CType(Child(Child(client.LastWritten, 1), 7), GlowNode).Children.OfType(Of GlowNode).Select(Function(n) n.Number))

            ' Set of delaytime (leaf 22).
            Dim root = GlowRootElementCollection.CreateRoot()
            ' The string "00:00:05" must become a DelayTime of 5 s, and the set's path must be
            ' passed to _RaiseCommand.
            root.Insert(New GlowQualifiedParameter({1, 7, 1, 22}) With {.Value = New GlowValue("00:00:05")})
            client.Receive(root)
            Assert.Equal(TimeSpan.FromSeconds(5), unit.DelayTime)
            Assert.Equal({1, 7, 1, 22}, raised.Last())

            ' Set of the pulse1 control (leaf 2) queues an EMBER command delayed like Axia.
            root = GlowRootElementCollection.CreateRoot()
            root.Insert(New GlowQualifiedParameter({1, 7, 1, 2}) With {.Value = New GlowValue(True)})
            client.Receive(root)
            ' The private commandQueue is read by reflection. Single means exactly one command was
            ' queued, so the set was not applied at once.
            Dim queue = CType(GetType(TZDUnit).GetField("commandQueue", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(unit), List(Of CommandList))
            Dim cmd = queue.Single()
            Assert.Equal(CommandList.CommandType.EMBER, cmd.datatype)
            Assert.Equal(AxiaControl.ControlType.pulse1, CType(cmd.data.emberpluscontrol, AxiaControl.ControlType))

            ' Subscribe to Status pulse1 (leaf 2), then a status update reaches that client only.
            root = GlowRootElementCollection.CreateRoot()
            Dim sub1 As New GlowQualifiedParameter({1, 7, 2, 2})
            sub1.EnsureChildren().Insert(New GlowCommand(30))
            root.Insert(sub1)
            client.Receive(root)
            ' Status leaf 2 is recorded as control 1 of unit 7, the pair _BroadcastStatusUpdate
            ' takes below.
            Assert.Contains(client.subscribedlist, Function(x) x.delayunit = 7 AndAlso x.control = 1)
            ' The update for unit 7, control 1 must be written as one qualified parameter at {1,
            ' 7, 2, 2} with value True.
            listener._BroadcastStatusUpdate(7, 1, True)
            Dim sent = CType(client.LastWritten.Single(), GlowQualifiedParameter)
            Assert.Equal({1, 7, 2, 2}, sent.Path)
            Assert.True(sent.Value.Boolean)
            ' An update for unit 3 writes nothing to this client, so LastWritten is still the same
            ' object.
            listener._BroadcastStatusUpdate(3, 1, "x")
            Assert.Same(sent, client.LastWritten.Single())
        Finally
            listener.Dispose()
            tcp.Close()
        End Try
    End Sub

End Class
