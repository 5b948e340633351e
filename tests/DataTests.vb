Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading.Tasks
Imports System.Xml

''' <summary>
''' Delayed data. Delay unit 1 (delay 2 s) is loaded from Settings.xml by
''' TimeZoneDelay.LoadPlayerSettings with three data ports and one unit TCP data port:
''' udp receiver UA -> UDP sender UT, TCP sender TT (init HELLO\r\n), disabled UDP sender UD;
''' tcp receiver TB -> UDP sender UB; tcpclient receiver (to the test's listener CL, init HI\r\n) ->
''' UDP sender UC; TcpDataControlPorts P and P2.
''' </summary>
Public Class DataFixture
    Implements IDisposable

    ''' <summary>
    ''' Settings.xml is written next to the assembly that holds TimeZoneDelay, and the save test
    ''' reads it back from the same path. Any Settings.xml already there is overwritten.
    ''' </summary>
    Public ReadOnly Dir As String = Path.GetDirectoryName(GetType(TimeZoneDelay).Assembly.Location)
    Public Svc As TimeZoneDelay
    ''' <summary>
    ''' The ports of these UDP sinks become the txPort addresses, so each sink records what one
    ''' sender emits. UD's sender is written with enabled False, so UD must stay empty.
    ''' </summary>
    Public UT, UD, UB, UC As Sink
    ''' <summary>
    ''' TT wraps the connection the tcp-out sender makes to the test. CL wraps the one the tcpclient
    ''' receiver makes. Tests also write through CL.Client to feed data into that receiver.
    ''' </summary>
    Public TT, CL As Sink
    ''' <summary>
    ''' The service listens on these ports, not the test. UA and TB are the udp and tcp receiver
    ''' ports; P and P2 are the two TcpDataControlPort entries.
    ''' </summary>
    Public UA, TB, P, P2 As Integer
    ''' <summary>
    ''' This is kept so the save test can compare the rewritten dataPorts element with it as a plain
    ''' string.
    ''' </summary>
    Public DataPortsXml As String

    ''' <summary>
    ''' Order matters here. Sinks and listeners must exist before the XML is built, because their
    ''' ports go into it. The accepts are started before the service loads, so connections made
    ''' during loading are picked up.
    ''' </summary>
    Public Sub New()
        UT = Sink.OnUdp() : UD = Sink.OnUdp() : UB = Sink.OnUdp() : UC = Sink.OnUdp()
        ' Port 0 lets the OS pick a loopback port, which is read back through LocalEndpoint.
        Dim ttListener As New TcpListener(IPAddress.Loopback, 0)
        Dim clListener As New TcpListener(IPAddress.Loopback, 0)
        ttListener.Start() : clListener.Start()
        Dim ttAccept = ttListener.AcceptTcpClientAsync()
        Dim clAccept = clListener.AcceptTcpClientAsync()
        UA = FreePort() : TB = FreePort() : P = FreePort() : P2 = FreePort()

        ' In VB these init strings hold literal backslash sequences, not control characters. The
        ' tests nevertheless wait for HELLO and HI followed by a real CR LF, so that is the form
        ' that must reach the sinks. Only c1 has sendInitMsg True, and only t3 is disabled.
        DataPortsXml = "<dataPorts>" &
            Port(1, "a1", UA, 1, "True", "", "False",
                 TxPort(1, "t1", 11, "", UT.Port, "udp-out") & TxPort(0, "t2", 12, "HELLO\r\n", CType(ttListener.LocalEndpoint, IPEndPoint).Port, "tcp-out") &
                 TxPort(1, "t3", 13, "", UD.Port, "udp-off", "False")) &
            Port(0, "b1", TB, 2, "True", "", "False", TxPort(1, "t4", 21, "", UB.Port, "udp-b")) &
            Port(2, "c1", CType(clListener.LocalEndpoint, IPEndPoint).Port, 3, "True", "HI\r\n", "True", TxPort(1, "t5", 31, "", UC.Port, "udp-c")) &
            "</dataPorts>"
        ' delayBySeconds 2 is the delay the tests measure against. Report accepts arrivals between
        ' 1.95 and 3.0 s after sending.
        File.WriteAllText(Path.Combine(Dir, "Settings.xml"),
"<configuration><globalSettings><mailServer/><mailPort/><mailAuth>false</mailAuth><mailUser/><mailPass/><mailFrom/></globalSettings>
<TimeZoneDelay><DelayUnit><FriendlyName>Data</FriendlyName><WaveinDeviceID>0</WaveinDeviceID><WaveoutDeviceID>0</WaveoutDeviceID>
<Settings><PlayerID>1</PlayerID><wasapiLatencyMS>100</wasapiLatencyMS><emailGroup/><delayBySeconds>2</delayBySeconds></Settings>
" & DataPortsXml & "<TcpDataControlPort><port>" & P & "</port><port>" & P2 & "</port></TcpDataControlPort></DelayUnit></TimeZoneDelay></configuration>")

        Svc = New TimeZoneDelay
        SetMailSettings(Svc)
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(Dir, "Settings.xml"))
        ' LoadPlayerSettings receives the DelayUnit nodes together with the whole document; it
        ' builds TZDUnits(0), which the next lines use.
        Svc.LoadPlayerSettings(doc.SelectNodes("/configuration/TimeZoneDelay/DelayUnit"), doc, 0)
        ' The licence is forced valid after loading and before startCommandList. The relays
        ' asserted by the tests run only after this sequence.
        Svc.TZDUnits(0).EPLicence = New Licence With {.isValid = True}
        Svc.startCommandList()
        ' Each accept must finish within 5 s. This shows that the tcp-out sender and the tcpclient
        ' receiver connected on their own after the unit loaded.
        Assert.True(ttAccept.Wait(5000), "the TCP sender did not connect")
        Assert.True(clAccept.Wait(5000), "the tcpclient receiver did not connect")
        TT = Sink.OnTcp(ttAccept.Result) : CL = Sink.OnTcp(clAccept.Result)
        ' Each listener takes only one connection. Stopping a listener leaves its accepted clients
        ' open.
        ttListener.Stop() : clListener.Stop()
    End Sub


    ''' <summary>A dataPorts/port element in the order SaveSettings writes it.</summary>
    Private Shared Function Port(dt As Integer, id As String, p As Integer, cid As Integer, enable As String, init As String, sendInit As String, tx As String) As String
        Return $"<port><datatype>{dt}</datatype><id>{id}</id><address>127.0.0.1</address><name>port-{id}</name><port>{p}</port><controlID>{cid}</controlID><enable>{enable}</enable><initMsg>{init}</initMsg><sendInitMsg>{sendInit}</sendInitMsg><loggingEnabled>False</loggingEnabled><txPorts>{tx}</txPorts></port>"
    End Function

    ''' <summary>
    ''' enabled defaults to "True"; only t3 passes "False".
    ''' </summary>
    Private Shared Function TxPort(dt As Integer, id As String, ctlid As Integer, init As String, p As Integer, name As String, Optional enabled As String = "True") As String
        Return $"<txPort><datatype>{dt}</datatype><id>{id}</id><ctlid>{ctlid}</ctlid><init>{init}</init><address>127.0.0.1</address><port>{p}</port><name>{name}</name><enabled>{enabled}</enabled><enabledlog>False</enabledlog></txPort>"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The command timer is stopped first so no queued command runs while units are torn down.
        ' The loop walks a ToArray copy, so it is unaffected if stopping a unit changes TZDUnits.
        Svc.commandTimer?.Stop()
        For Each u In Svc.TZDUnits.ToArray
            u.StopTZDUnit()
        Next
        ' The null checks cover a constructor that failed before every sink was assigned.
        For Each s In {UT, UD, UB, UC, TT, CL}
            s?.Close()
        Next
    End Sub
End Class

''' <summary>Records what arrives on a UDP socket or an accepted TCP connection, with the time.</summary>
Public Class Sink
    ''' <summary>
    ''' Each entry is one read chunk decoded as UTF-8, stamped with its UTC arrival time. The reader
    ''' thread appends while tests read, so every access locks Got. A TCP message can be split over
    ''' chunks or merged into one, which is why WaitFor joins them.
    ''' </summary>
    Public ReadOnly Got As New List(Of (At As Date, Text As String))
    ''' <summary>
    ''' Set only by OnUdp: the loopback port the socket bound.
    ''' </summary>
    Public Port As Integer
    ''' <summary>
    ''' Set only by OnTcp, so tests can write back over the same connection.
    ''' </summary>
    Public Client As TcpClient
    Private socket As UdpClient

    Public Shared Function OnUdp() As Sink
        ' Binding loopback port 0 gives a free port. Each Receive returns one datagram, so each
        ' datagram becomes one entry. Closing the socket makes Receive throw, which ends the
        ' reader in Run.
        Dim s As New Sink With {.socket = New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))}
        s.Port = CType(s.socket.Client.LocalEndPoint, IPEndPoint).Port
        s.Run(Function()
                  Dim from As IPEndPoint = Nothing
                  Return s.socket.Receive(from)
              End Function)
        Return s
    End Function

    Public Shared Function OnTcp(client As TcpClient) As Sink
        Dim s As New Sink With {.Client = client}
        ' The buffer is reused for every read. Take(n).ToArray copies the bytes, so stored chunks
        ' never share memory with it.
        Dim buf(4095) As Byte
        s.Run(Function()
                  Dim n = client.GetStream().Read(buf, 0, buf.Length)
                  ' A zero-byte read means the peer closed. Returning Nothing makes Run leave its
                  ' loop.
                  Return If(n = 0, Nothing, buf.Take(n).ToArray())
              End Function)
        Return s
    End Function

    Private Sub Run(read As Func(Of Byte()))
        ' The background thread does not keep the test process alive. Any exception, such as one
        ' from a closed socket, ends the loop silently.
        Dim th As New Thread(Sub()
                                 Try
                                     Do
                                         Dim b = read()
                                         If b Is Nothing Then Exit Do
                                         SyncLock Got : Got.Add((Date.UtcNow, Encoding.UTF8.GetString(b))) : End SyncLock
                                     Loop
                                 Catch
                                 End Try
                             End Sub) With {.IsBackground = True}
        th.Start()
    End Sub

    ''' <summary>Time the text has fully arrived (chunks joined), waiting up to ms; Nothing if never.</summary>
    Public Function WaitFor(text As String, Optional ms As Integer = 5000) As Date?
        ' WaitFor joins chunks in arrival order and returns the time of the chunk that completes
        ' the first match. For example, chunks "li" and "ne-1\r\n" match on the second, so its At
        ' is returned. Earlier text also counts, so callers that need "not before X" check All()
        ' first. It polls every 10 ms and returns Nothing after ms.
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Do
            SyncLock Got
                Dim all = ""
                For Each g In Got
                    all &= g.Text
                    If all.Contains(text) Then Return g.At
                Next
            End SyncLock
            If sw.ElapsedMilliseconds > ms Then Return Nothing
            Thread.Sleep(10)
        Loop
    End Function

    Public Function All() As String
        SyncLock Got
            ' This is a snapshot of everything received so far, or "" if nothing has arrived.
            Return String.Concat(Got.Select(Function(g) g.Text))
        End SyncLock
    End Function

    Public Sub Close()
        ' Only one of socket and Client is ever set, hence both null checks.
        socket?.Close()
        Client?.Close()
    End Sub
End Class

Public Class DataTests
    Implements IClassFixture(Of DataFixture)
    ''' <summary>
    ''' xUnit builds the fixture once for the whole class. Each test uses its own receivers and
    ''' sinks, so the emptiness checks do not depend on test order.
    ''' </summary>
    Private ReadOnly f As DataFixture

    Public Sub New(fixture As DataFixture)
        f = fixture
    End Sub

    ''' <summary>
    ''' This fails if nothing arrived, prints the latency, and requires 1.95 to 3.0 s. The lower
    ''' bound sits just under the 2 s delay to allow timer slack. For example, sent at 10:00:00.000
    ''' and arrived at 10:00:02.120 gives 2.12 and passes; 1.5 would mean no delay was applied.
    ''' </summary>
    Private Shared Function Report(what As String, sent As Date, arrived As Date?) As Double
        Assert.True(arrived.HasValue, what & " never arrived")
        Dim s = (arrived.Value - sent).TotalSeconds
        Console.WriteLine($"{what}: arrived +{s:0.000}s")
        Assert.InRange(s, 1.95, 3.0)
        Return s
    End Function

    <Fact>
    Public Sub UdpLineReachesEnabledSendersAfterTheDelayOnly()
        ' Waiting for the init message first shows the TCP sender is connected before data is
        ' sent.
        Assert.True(f.TT.WaitFor("HELLO" & vbCrLf).HasValue, "TCP sender sent no init message")
        Dim line = "line-1" & vbCrLf
        Dim sent = Date.UtcNow
        Using c As New UdpClient
            ' line.Length equals the byte count only because the text is ASCII.
            c.Send(Encoding.UTF8.GetBytes(line), line.Length, "127.0.0.1", f.UA)
        End Using
        ' At 1.8 s, still inside the 2 s delay, neither enabled sender may have delivered the line
        ' yet.
        Thread.Sleep(1800)
        Assert.DoesNotContain("line-1", f.UT.All())
        Assert.DoesNotContain("line-1", f.TT.All())
        Report("udp rx -> UDP sender", sent, f.UT.WaitFor(line))
        Report("udp rx -> TCP sender", sent, f.TT.WaitFor(line))
        ' The extra 300 ms after the enabled senders delivered gives the disabled sender time in
        ' which it would also have sent.
        Thread.Sleep(300)
        Assert.Equal("", f.UD.All())
    End Sub

    <Fact>
    Public Sub TcpAndTcpClientReceiversRelayAfterTheDelay()
        ' This confirms sendInitMsg True made the receiver send HI over its own connection, which
        ' CL.Client then uses for writing.
        Assert.True(f.CL.WaitFor("HI" & vbCrLf).HasValue, "tcpclient receiver sent no init message")
        Using c As New TcpClient("127.0.0.1", f.TB)
            Dim sent = Date.UtcNow
            ' 7 is "tcp-rx" plus LF, one byte each.
            c.GetStream().Write(Encoding.UTF8.GetBytes("tcp-rx" & vbLf), 0, 7)
            ' é takes two bytes in UTF-8, so b.Length is passed rather than the text length.
            ' Matching the é at UC shows the bytes are relayed unchanged.
            Dim b = Encoding.UTF8.GetBytes("client-rx é" & vbLf)
            f.CL.Client.GetStream().Write(b, 0, b.Length)
            Thread.Sleep(1800)
            ' Joining both sinks checks in one assert that neither relayed anything before the
            ' delay ended.
            Assert.Equal("", f.UB.All() & f.UC.All())
            Report("tcp rx -> UDP sender", sent, f.UB.WaitFor("tcp-rx" & vbLf))
            Report("tcpclient rx -> UDP sender", sent, f.UC.WaitFor("client-rx é" & vbLf))
        End Using
    End Sub

    <Fact>
    Public Sub UnitTcpDataPortClientGetsAnotherClientsBytesAfterTheDelay()
        ' a and b share port P and other uses P2. Bytes from a must reach b only, after the delay,
        ' and never a itself or a client on the other port.
        Using a As New TcpClient("127.0.0.1", f.P), b As New TcpClient("127.0.0.1", f.P), other As New TcpClient("127.0.0.1", f.P2)
            Dim sa = Sink.OnTcp(a), sb = Sink.OnTcp(b), so = Sink.OnTcp(other)
            ' This gives the service time to accept all three connections before data is sent.
            Thread.Sleep(200)
            Dim sent = Date.UtcNow
            ' 7 is "relay" plus CR LF.
            a.GetStream().Write(Encoding.ASCII.GetBytes("relay" & vbCrLf), 0, 7)
            Thread.Sleep(1800)
            Assert.Equal("", sb.All())
            Report("TCP data port client a -> client b", sent, sb.WaitFor("relay" & vbCrLf))
            ' After b has the data, 300 ms more must pass with nothing echoed to a or sent to the
            ' P2 client.
            Thread.Sleep(300)
            Assert.Equal("", sa.All() & so.All())
        End Using
    End Sub

    <Fact>
    Public Sub DataPortsSurviveSaveSettingsUnchanged()
        ' SaveSetting rewrites Settings.xml from the loaded unit. Any difference in element order
        ' or text from the fixture's string fails the comparison.
        f.Svc.TZDUnits(0).SaveSetting()
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(f.Dir, "Settings.xml"))
        Assert.Equal(f.DataPortsXml, doc.SelectSingleNode("//DelayUnit/dataPorts").OuterXml)
        ' The control ports must come back in their original order, P then P2.
        Assert.Equal(f.P & "," & f.P2, String.Join(",", doc.SelectNodes("//DelayUnit/TcpDataControlPort/port").Cast(Of XmlNode).Select(Function(n) n.InnerText)))
    End Sub

    ''' <summary>Find 6: disconnecting one client by address and port leaves the others connected.</summary>
    <Fact>
    Public Sub TcpClientServerDisconnectEndsOnlyThatClient()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        Using c1 As New TcpClient("127.0.0.1", port), c2 As New TcpClient("127.0.0.1", port)
            ' c1 connected first, so the first accept is expected to be its server side. The
            ' listener port is passed to both servers.
            Dim s1 As New tcpClientServer(l.AcceptTcpClient(), port), s2 As New tcpClientServer(l.AcceptTcpClient(), port)
            Dim local = CType(c1.Client.LocalEndPoint, IPEndPoint)
            ' c1's local endpoint is the remote address and port that s1 sees.
            s1.disconnectConnectedClient(local.Address.ToString, local.Port.ToString)
            ' The list is shared through the type, so it is read under its own lock.
            SyncLock tcpClientServer.AllConnectedClientList
                Assert.DoesNotContain(s1, tcpClientServer.AllConnectedClientList)
                Assert.Contains(s2, tcpClientServer.AllConnectedClientList)
            End SyncLock
            ' s2 is stopped so the shared list does not keep it after the test.
            s2.stop_server()
        End Using
        l.Stop()
    End Sub

    ''' <summary>
    ''' Finds 33, 40, 43, 46, 48 and 51: a TCP client receiver moves port without blocking, forwards only to
    ''' enabled senders, and closeConnection closes its clients, also after another client left; tcp links
    ''' retry again after disconnect/connect.
    ''' </summary>
    <Fact>
    Public Sub TcpDataClientReceiveMovesForwardsAndCloses()
        Dim onL As New TcpListener(IPAddress.Loopback, 0), offL As New TcpListener(IPAddress.Loopback, 0)
        onL.Start() : offL.Start()
        ' Both senders point at test listeners. onS is created enabled and offS disabled.
        Dim onS As New tcpDataClientSend("127.0.0.1", CType(onL.LocalEndpoint, IPEndPoint).Port, "", "on", 1, Nothing, True, "")
        Dim offS As New tcpDataClientSend("127.0.0.1", CType(offL.LocalEndpoint, IPEndPoint).Port, "", "off", 2, Nothing, False, "")
        Dim rx As New tcpDataClientReceive(FreePort(), Nothing, 0)
        rx.addSend(onS) : rx.addSend(offS)
        ' These accepts block until each sender connects, the disabled one included.
        Dim sOn = Sink.OnTcp(onL.AcceptTcpClient()), sOff = Sink.OnTcp(offL.AcceptTcpClient())
        ' ListenStart blocks, so it runs on its own background thread.
        Call New Thread(AddressOf rx.ListenStart) With {.IsBackground = True}.Start()
        Thread.Sleep(200)
        ' Setting rxport runs in a Task so that a call which never returns fails after 3 s instead
        ' of hanging the test.
        Assert.True(Task.Run(Sub() rx.rxport = FreePort()).Wait(3000), "setting rxport did not return")
        Thread.Sleep(300)
        ' A client connects and leaves at once, so the checks below run after another client has
        ' already gone.
        Call New TcpClient("127.0.0.1", rx.rxport).Close()
        Using c As New TcpClient("127.0.0.1", rx.rxport)
            Thread.Sleep(200)
            ' No line terminator is sent; the enabled sink matches the raw bytes.
            c.GetStream().Write(Encoding.ASCII.GetBytes("fwd"), 0, 3)
            Assert.True(sOn.WaitFor("fwd").HasValue, "the enabled sender got nothing")
            Thread.Sleep(300)
            Assert.Equal("", sOff.All())
            rx.closeConnection()
            ' A send after closeConnection must not throw.
            rx.sendMsg(Encoding.ASCII.GetBytes("late"))
            ' The read returns 0 only if the service closed this socket. The timeout makes it
            ' throw instead of waiting forever.
            c.ReceiveTimeout = 3000
            Assert.Equal(0, c.GetStream().Read(New Byte(0) {}, 0, 1))
        End Using
        ' rc connects to onL, whose backlog queues the connection even though nothing accepts it.
        Dim rc As New tcpDataClient("127.0.0.1", CType(onL.LocalEndpoint, IPEndPoint).Port, False, "rc", 3, Nothing, True, "")
        rc.disconnect() : rc.connect() : onS.disconnect() : onS.connect()
        ' Both links must keep closeDown False after a disconnect followed by connect.
        Assert.False(rc.closeDown)
        Assert.False(onS.closeDown)
        rc.disconnect() : onS.disconnect()
        sOn.Close() : sOff.Close() : onL.Stop() : offL.Stop()
    End Sub

    ''' <summary>Finds 11, 23 and 35: a UDP sender sends after disconnect/connect; a UDP receiver takes a port
    ''' before connect and keeps receiving after a handler throws.</summary>
    <Fact>
    Public Sub UdpSenderAndReceiverKeepWorking()
        Dim su = Sink.OnUdp()
        Dim tx As New udpDataClientSend("127.0.0.1", su.Port, "", "u", 1, Nothing, True, "")
        tx.disconnect() : tx.connect()
        ' This send after disconnect and connect must still reach the sink.
        tx.send(Encoding.ASCII.GetBytes("again"))
        Assert.True(su.WaitFor("again").HasValue, "nothing sent after disconnect and connect")
        tx.disconnect() : su.Close()

        ' The receiver is created on one port and moved to another before connect, so the
        ' datagrams below go to the second port.
        Dim rx As New udpDataReceive(FreePort())
        rx.port = FreePort()
        Dim got As New List(Of String)
        AddHandler rx.dataReceived, Sub(d, n)
                                        SyncLock got : got.Add(Encoding.ASCII.GetString(d)) : End SyncLock
                                        ' The handler throws on the first message only. The test
                                        ' expects both messages recorded, so the failure must not
                                        ' end the receive loop.
                                        If got.Count = 1 Then Throw New InvalidOperationException("handler failed")
                                    End Sub
        rx.connect()
        Using c As New UdpClient
            c.Send(Encoding.ASCII.GetBytes("first"), 5, "127.0.0.1", rx.port)
            ' The pause lets the first datagram and its throwing handler finish before the second
            ' is sent.
            Thread.Sleep(200)
            c.Send(Encoding.ASCII.GetBytes("second"), 6, "127.0.0.1", rx.port)
        End Using
        Dim sw = Diagnostics.Stopwatch.StartNew()
        ' This polls up to 3 s for the second message, then checks the order.
        Do Until sw.ElapsedMilliseconds > 3000 OrElse got.Contains("second")
            Thread.Sleep(20)
        Loop
        rx.disconnect()
        Assert.Equal({"first", "second"}, got.ToArray())
    End Sub
End Class
