Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Xml

''' <summary>
''' GPIO through the delay: a TcpListener on 127.0.0.1:93 plays the Axia node and one on
''' 127.0.0.1:55776 the Wheatstone blade. Delay unit 1 (delay 2 s) is loaded from Settings.xml:
''' Axia GPO 5 = pulse1, latch1 (snake mode "Abc") -> GPI 6; blade SLIO 12 = latch2 -> SLIO 13.
''' </summary>
Public Class GpioTests
    Private Const BladeGuid As String = "6f1c2a9e-0000-4000-8000-00000000b1ad"

    ''' <summary>A peer that records every line it receives with the time it arrived.</summary>
    Private Class Peer
        ''' <summary>
        ''' Only non-empty lines are kept, with UTC arrival time, under a lock because the reader
        ''' thread appends.
        ''' </summary>
        Public ReadOnly Lines As New List(Of (At As Date, Text As String))
        Public Client As TcpClient

        ''' <summary>
        ''' The service must connect within 8 s. ReadLine strips the CR LF, so stored lines compare
        ''' without it.
        ''' </summary>
        Public Sub New(listener As TcpListener)
            Dim t = listener.AcceptTcpClientAsync()
            Assert.True(t.Wait(8000), "no connection")
            Client = t.Result
            Dim reader As New StreamReader(Client.GetStream())
            Dim th As New Thread(Sub()
                                     Try
                                         Do
                                             Dim l = reader.ReadLine()
                                             If l Is Nothing Then Exit Do
                                             If l <> "" Then SyncLock Lines : Lines.Add((Date.UtcNow, l)) : End SyncLock
                                         Loop
                                     Catch
                                     End Try
                                 End Sub) With {.IsBackground = True}
            th.Start()
        End Sub

        Public Sub Send(msg As String)
            ' CR LF is appended because the peer protocol here is line based.
            Dim b = System.Text.Encoding.ASCII.GetBytes(msg & vbCrLf)
            Client.GetStream().Write(b, 0, b.Length)
        End Sub

        ''' <summary>Time the line first arrived (after since), waiting up to ms.</summary>
        Public Function WaitFor(line As String, since As Date, Optional ms As Integer = 4000) As Date?
            ' The match is exact line equality with At at or after since. Passing the send time
            ' ignores identical lines that arrived earlier.
            Dim sw = Diagnostics.Stopwatch.StartNew()
            Do
                SyncLock Lines
                    For Each l In Lines
                        If l.Text = line AndAlso l.At >= since Then Return l.At
                    Next
                End SyncLock
                If sw.ElapsedMilliseconds > ms Then Return Nothing
                Thread.Sleep(20)
            Loop
        End Function
    End Class

    ''' <summary>
    ''' This is the same directory the data fixture writes to, so both write the same Settings.xml.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Path.GetDirectoryName(GetType(TimeZoneDelay).Assembly.Location)

    Private Shared Sub WriteSettings()
        ' Axia control port 5 maps pin1 to pulse1 and pin2 to latch1, and status port 6 maps the
        ' same pins. Wheatstone port 12 controls latch2 and port 13 shows it; BladeGuid ties both
        ' to the one blade.
        File.WriteAllText(Path.Combine(Dir, "Settings.xml"),
"<configuration><globalSettings>
<mailServer/><mailPort/><mailAuth>false</mailAuth><mailUser/><mailPass/><mailFrom/><useAxia>true</useAxia>
<wheatstoneBlade><blade><address>127.0.0.1</address><guid>" & BladeGuid & "</guid><name>blade</name></blade></wheatstoneBlade>
</globalSettings><TimeZoneDelay><DelayUnit>
<FriendlyName>Gpio</FriendlyName><WaveinDeviceID>0</WaveinDeviceID><WaveoutDeviceID>0</WaveoutDeviceID>
<Settings><PlayerID>1</PlayerID><wasapiLatencyMS>100</wasapiLatencyMS><emailGroup/><delayBySeconds>2</delayBySeconds></Settings>
<axiaControlPorts><controlPort><port>5</port><snakeMode>Abc</snakeMode><pin1>pulse1</pin1><pin2>latch1</pin2><pin3>none</pin3><pin4>none</pin4><pin5>none</pin5></controlPort></axiaControlPorts>
<axiaStatusPorts><statusPort><port>6</port><pin1>pulse1</pin1><pin2>latch1</pin2><pin3>none</pin3><pin4>none</pin4><pin5>none</pin5></statusPort></axiaStatusPorts>
<wheatstoneStatusPorts><statusPort><port>13</port><server>" & BladeGuid & "</server><status>latch2</status></statusPort></wheatstoneStatusPorts>
<wheatstoneControlPorts><controlPort><port>12</port><server>" & BladeGuid & "</server><control>latch2</control></controlPort></wheatstoneControlPorts>
</DelayUnit></TimeZoneDelay></configuration>")
    End Sub

    ''' <summary>The service object with blades and unit 1 loaded from Settings.xml, licence made valid.</summary>
    Private Shared Function StartService() As TimeZoneDelay
        ' GetWSBlades, which is private and so invoked by reflection, runs before
        ' LoadPlayerSettings. The unit is then loaded from the same document, its licence made
        ' valid, and the command list started.
        WriteSettings()
        Dim svc As New TimeZoneDelay
        svc.axialogger = log4net.LogManager.GetLogger("AxiaLogger")
        svc.wslogger = log4net.LogManager.GetLogger("WheatstoneLogger")
        Dim f = BindingFlags.NonPublic Or BindingFlags.Instance
        SetMailSettings(svc)
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(Dir, "Settings.xml"))
        GetType(TimeZoneDelay).GetMethod("GetWSBlades", f).Invoke(svc, {doc})
        svc.LoadPlayerSettings(doc.SelectNodes("/configuration/TimeZoneDelay/DelayUnit"), doc, 0)
        svc.TZDUnits(0).EPLicence = New Licence With {.isValid = True}
        svc.startCommandList()
        Return svc
    End Function

    Private Shared Sub StopService(svc As TimeZoneDelay)
        ' The command timer and heartbeat are stopped before the units. Settings.xml is deleted so
        ' the next start uses freshly written settings.
        svc.commandTimer?.Stop()
        svc.wsheartbeat.Stop()
        For Each u In svc.TZDUnits.ToArray
            u.StopTZDUnit()
        Next
        File.Delete(Path.Combine(Dir, "Settings.xml"))
    End Sub

    <Fact>
    Public Sub AxiaNodeGetsDelayedStatusPinsSnakeModeAndNoReconnectAfterStop()
        ' The node listener is up before the service starts, so its connection finds a listener.
        Dim node As New TcpListener(IPAddress.Loopback, 93)
        node.Start()
        Dim svc = StartService()
        Try
            svc.AxiaGpioObj.useAxia = True
            svc.StartAxiaGPIO()
            Dim peer As New Peer(node)
            ' t0 is set one second back so lines that arrived just before this moment still count.
            Dim t0 = Date.UtcNow.AddSeconds(-1)
            ' Each handshake line must arrive at least once after t0; their order is not checked.
            For Each l In {"LOGIN user", "VER", "ADD GPI", "ADD GPO", "CFG GPO", "CFG GPO 5 SRCA:""Abc"""}
                Assert.True(peer.WaitFor(l, t0).HasValue, "node did not get " & l)
            Next

            peer.Send("VER LWRP:1.3 DEVN:""xNode"" SYSV:2.0 NSRC:0 NDST:0 NGPI:8 NGPO:8")
            Dim sw = Diagnostics.Stopwatch.StartNew()
            ' sysv is the last VER value the service stores.
            While svc.AxiaGpioObj.sysv <> "2.0" AndAlso sw.ElapsedMilliseconds < 3000
                Thread.Sleep(20)
            End While
            Assert.Equal({"8", "8", "1.3", """xNode"""}, {svc.AxiaGpioObj.ngpo, svc.AxiaGpioObj.ngpi, svc.AxiaGpioObj.lwrp, svc.AxiaGpioObj.devn})

            ' pin1 pulse1 and pin2 latch1 go low; 1 s later both go high (a pulse ignores H).
            Dim sent = Date.UtcNow
            ' Pins 1 and 2 go low now and high 1 s later. With the 2 s delay, GPI 6 should show
            ' "lxxxx" and "xlxxx" near +2 s and the latch's "xhxxx" near +3 s. The pulse ends by
            ' itself 400 to 1000 ms after it starts, whatever H arrives.
            peer.Send("GPO 5 LLhhh")
            Thread.Sleep(1000)
            peer.Send("GPO 5 HHhhh")
            Dim pulseOn = peer.WaitFor("GPI 6 lxxxx", sent)
            Dim latchOn = peer.WaitFor("GPI 6 xlxxx", sent)
            Dim pulseOff = peer.WaitFor("GPI 6 hxxxx", sent)
            Dim latchOff = peer.WaitFor("GPI 6 xhxxx", sent)
            Assert.True(pulseOn.HasValue AndAlso latchOn.HasValue AndAlso pulseOff.HasValue AndAlso latchOff.HasValue)
            Assert.InRange((pulseOn.Value - sent).TotalSeconds, 1.9, 3.0)
            Assert.InRange((latchOn.Value - sent).TotalSeconds, 1.9, 3.0)
            Assert.InRange((pulseOff.Value - pulseOn.Value).TotalMilliseconds, 400, 1000)
            Assert.InRange((latchOff.Value - sent).TotalSeconds, 2.9, 4.0)
            ' Exactly one pulse start means the later H did not retrigger pin 1.
            Assert.Equal(1, peer.Lines.Where(Function(x) x.Text.StartsWith("GPI")).Count(Function(x) x.Text = "GPI 6 lxxxx"))
            Dim gpi = peer.Lines.Where(Function(x) x.Text.StartsWith("GPI")).Select(Function(x) $"+{(x.At - sent).TotalSeconds:0.00}s {x.Text}")
            Console.WriteLine("Axia node saw: " & String.Join(" | ", gpi))

            ' A CFG from the node must change snakeMode of the first control port to "x". The 300
            ' ms pause gives time for the change to be written to Settings.xml.
            peer.Send("CFG GPO 5 SRCA:""x""")
            sw.Restart()
            While svc.TZDUnits(0).ControlPorts(0).snakeMode <> "x" AndAlso sw.ElapsedMilliseconds < 3000
                Thread.Sleep(20)
            End While
            Thread.Sleep(300)
            Dim saved As New XmlDocument
            saved.Load(Path.Combine(Dir, "Settings.xml"))
            Assert.Equal("x", saved.SelectSingleNode("//DelayUnit/axiaControlPorts/controlPort/snakeMode").InnerText)

            svc.StopAxiaGPIO()
            peer.Client.Close()
            ' This waits 5.6 s. Pending stays False only if no new connection arrived after
            ' StopAxiaGPIO and the close.
            Thread.Sleep(5600)
            Assert.False(node.Pending(), "the service reconnected after StopAxiaGPIO")
        Finally
            ' This runs StopAxiaGPIO again so failure paths also stop Axia; on success it is the
            ' second call.
            svc.StopAxiaGPIO()
            StopService(svc)
            node.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub WheatstoneBladeIsSubscribedAndGetsDelayedSlio()
        Dim blade As New TcpListener(IPAddress.Loopback, 55776)
        blade.Start()
        Dim svc = StartService()
        Try
            ' StartWS must connect to the blade listener, which Peer then accepts.
            svc.StartWS()
            Dim peer As New Peer(blade)
            Dim t0 = Date.UtcNow.AddSeconds(-1)
            ' The service must query SLIO and subscribe to both ports, 12 for control and 13 for
            ' status.
            For Each l In {"<SYS?SLIO>", "<SLIOSUB:12|LVL:1>", "<SLIOSUB:13|LVL:1>"}
                Assert.True(peer.WaitFor(l, t0).HasValue, "blade did not get " & l)
            Next
            Dim sent = Date.UtcNow
            ' An event on SLIO 12 must come back as SLIO 13 set to level 1 after the 2 s delay,
            ' within 1.9 to 3.0 s.
            peer.Send("<SLIOEVENT:12|LVL:1>")
            Dim got = peer.WaitFor("<SLIO:13|LVL:1>", sent)
            Assert.True(got.HasValue)
            Console.WriteLine($"blade saw <SLIO:13|LVL:1> +{(got.Value - sent).TotalSeconds:0.00}s")
            Assert.InRange((got.Value - sent).TotalSeconds, 1.9, 3.0)
        Finally
            StopService(svc)
            ' The keys are copied with ToArray so the loop is unaffected if deleting a server
            ' changes the dictionary.
            For Each k In svc.wheatstoneblades.Keys.ToArray
                svc.DeleteWSServer(k)
            Next
            blade.Stop()
        End Try
    End Sub
End Class
