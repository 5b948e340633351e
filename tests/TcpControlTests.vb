Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Collections
Imports System.Reflection
Imports System.Xml

''' <summary>
''' The TCP control protocol: the service's own BeginTcpServer over a unit that
''' LoadPlayerSettings builds from a Settings.xml DelayUnit, driven by a TcpClient.
''' </summary>
Public Class TcpControlTests
    Implements IDisposable

    ''' <summary>
    ''' Written as PlayerID, so commands address the unit as DELAY_7.
    ''' </summary>
    Private Const Id As Integer = 7
    Private ReadOnly svc As New TimeZoneDelay
    ' Where the service's My.Application.Info.DirectoryPath points (the runner shadow-copies assemblies).
    Private ReadOnly settingsPath As String = Path.Combine(Path.GetDirectoryName(GetType(TimeZoneDelay).Assembly.Location), "Settings.xml")
    ''' <summary>
    ''' The Settings.xml present before the test, restored in Dispose. Nothing means there was none,
    ''' and the file is deleted instead.
    ''' </summary>
    Private ReadOnly savedSettings As String
    Private ReadOnly store As String = Path.Combine(Path.GetTempPath(), "tzd-tcpcontrol-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly controlPort As Integer = FreePort()
    Private ReadOnly unit As TZDUnit
    Private ReadOnly webMessages As New List(Of String)
    Private client As TcpClient
    Private reader As StreamReader
    ''' <summary>
    ''' Set by each Cmd to the last four reply lines, the answer to the GET TZDUNITS fence.
    ''' </summary>
    Private fence As List(Of String)

    ''' <summary>
    ''' xUnit builds one instance per test, so each test gets its own service, Settings.xml, unit
    ''' and control server; Dispose undoes them. The unit is loaded straight from the DelayUnit
    ''' nodes and then given a valid licence.
    ''' </summary>
    Public Sub New()
        If File.Exists(settingsPath) Then savedSettings = File.ReadAllText(settingsPath)
        Directory.CreateDirectory(store)
        ' One data channel. {0} is the port shared by the channel and both senders, {1} is the
        ' controlID that also forms the ids (ch1, s11, s12), and {2} is enable. Its two senders
        ' have ctlid 1 and 2.
        Dim ch As String = "<port><datatype>1</datatype><port>{0}</port><id>ch{1}</id><name>ch{1}</name><controlID>{1}</controlID><enable>{2}</enable><txPorts>" &
            "<txPort><datatype>1</datatype><address>127.0.0.1</address><port>{0}</port><init></init><name>s1</name><ctlid>1</ctlid><enabled>true</enabled><id>s{1}1</id></txPort>" &
            "<txPort><datatype>1</datatype><address>127.0.0.1</address><port>{0}</port><init></init><name>s2</name><ctlid>2</ctlid><enabled>true</enabled><id>s{1}2</id></txPort></txPorts></port>"
        ' Channel 1 is enabled and channel 2 disabled, each on its own free port. The control port
        ' goes in globalSettings.
        File.WriteAllText(settingsPath, "<configuration><TimeZoneDelay><DelayUnit><FriendlyName>Studio A</FriendlyName><WaveinDeviceID>0</WaveinDeviceID><WaveoutDeviceID>0</WaveoutDeviceID>" &
            "<Settings><PlayerID>" & Id & "</PlayerID><wasapiLatencyMS>100</wasapiLatencyMS><emailGroup></emailGroup><storageLocation>" & store & "</storageLocation>" &
            "<fileStorageCount>1</fileStorageCount><bufferSize>00:01:00</bufferSize></Settings><dataPorts>" &
            String.Format(ch, FreePort(), 1, "true") & String.Format(ch, FreePort(), 2, "false") & "</dataPorts></DelayUnit></TimeZoneDelay>" &
            "<globalSettings><tcpControl>" & controlPort & "</tcpControl><mailServer/><mailPort/><mailAuth/><mailUser/><mailPass/><mailFrom/><mailGroups/></globalSettings></configuration>")
        ' OnStart builds mailsettings before any unit loads; SaveSettings writes from it.
        SetMailSettings(svc)
        Dim doc As New XmlDocument
        doc.Load(settingsPath)
        svc.LoadPlayerSettings(doc.SelectNodes("/configuration/TimeZoneDelay/DelayUnit"), doc, 0)
        unit = svc.TZDUnits(0)
        unit.EPLicence = New Licence With {.isValid = True}
        svc.TCPControlPort = controlPort
        svc.BeginTcpServer(controlPort)
        ' Collects what the control server sends towards the web console. The list is locked
        ' because the handler runs on server threads while the test reads it.
        AddHandler svc.tcpControlServer.WebsocketSend, Sub(s As String)
                                                     SyncLock webMessages
                                                         webMessages.Add(s)
                                                     End SyncLock
                                                 End Sub
    End Sub


    ''' <summary>
    ''' True when a loopback connect succeeds and False when it is refused. The probe connection is
    ''' closed at once.
    ''' </summary>
    Private Shared Function Listening(port As Integer) As Boolean
        Try
            Using c As New TcpClient
                c.Connect(IPAddress.Loopback, port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The 3 s receive timeout makes a missing reply throw instead of blocking the test.
    ''' </summary>
    Private Sub Connect()
        client = New TcpClient
        client.Connect(IPAddress.Loopback, controlPort)
        client.ReceiveTimeout = 3000
        reader = New StreamReader(client.GetStream(), Text.Encoding.ASCII)
    End Sub

    ''' <summary>Sends one line, then GET TZDUNITS as a fence; returns the reply lines before the fence's four.</summary>
    Private Function Cmd(line As String) As List(Of String)
        ' Both commands go in one write. The fence reply ends with END, so reading up to the first
        ' "END" line collects the reply to line followed by the fence. Its four lines are STATUS,
        ' BEGIN, one ID line for the single unit, and END.
        Dim w = Text.Encoding.ASCII.GetBytes(line & vbCrLf & "GET TZDUNITS" & vbCrLf)
        client.GetStream().Write(w, 0, w.Length)
        Dim lines As New List(Of String)
        Do
            lines.Add(reader.ReadLine())
        Loop Until lines.Last() = "END"
        fence = lines.Skip(lines.Count - 4).ToList()
        Return lines.Take(lines.Count - 4).ToList()
    End Function

    ''' <summary>
    ''' Reads Settings.xml from disk on every call, so assertions see what the service last saved.
    ''' </summary>
    Private Function SavedUnit() As XmlNode
        Dim doc As New XmlDocument
        doc.Load(settingsPath)
        Return doc.SelectSingleNode("/configuration/TimeZoneDelay/DelayUnit")
    End Function

    ''' <summary>
    ''' The commands run in order on one connection, so the login state and each earlier change
    ''' carry into later steps.
    ''' </summary>
    <Fact>
    Public Sub ControlProtocol_RepliesAndEffects()
        Connect()
        ' Before LOGIN, SET is refused and the delay stays zero.
        Assert.Equal({"ERROR IN COMMAND - NOT LOGGED IN"}, Cmd("SET DELAY_" & Id & ".OFFSET=00:00:05"))
        Assert.Equal(TimeSpan.Zero, unit.DelayTime)
        Assert.Equal({"ERROR IN COMMAND"}, Cmd("FROB DELAY_" & Id))
        ' An empty line gets no reply, so only the fence comes back.
        Assert.Empty(Cmd(""))
        Assert.Equal({"STATUS", "BEGIN", "ID=" & Id & " NAME=Studio A", "END"}, fence) ' GET TZDUNITS
        Assert.Equal({"USER LOGGED IN"}, Cmd("LOGIN"))

        ' SET OFFSET: the delay changes, Settings.xml is saved, the web console is told to refresh.
        Assert.Empty(Cmd("SET DELAY_" & Id & ".OFFSET=00:00:05"))
        Assert.Equal(TimeSpan.FromSeconds(5), unit.DelayTime)
        ' The offset is saved as whole seconds: 00:00:05 is stored as "5".
        Assert.Equal("5", SavedUnit().SelectSingleNode("Settings/delayBySeconds").InnerText)
        Assert.Contains(webMessages, Function(m) m.Contains("refreshsettings"))
        ' A first item that is not OFFSET must not leave a leading comma.
        Assert.Equal({"STATUS DELAY_" & Id & ".OFFSET=00:00:05"}, Cmd("GET DELAY_" & Id & ".BUILD,OFFSET"))

        ' Data channel ENABLE: plain, exclusive TRUE& / FALSE&, and the .TX.<ctlid>. sender form.
        Dim ch1 = unit.dataPortList.Find(Function(x) x.controlid = 1)
        Dim ch2 = unit.dataPortList.Find(Function(x) x.controlid = 2)
        ' Plain TRUE enables channel 2 and leaves channel 1 as it was. TRUE& enables 2 and
        ' disables the rest. FALSE& disables 2 and enables the rest, and that last state is saved.
        Assert.Empty(Cmd("SET DELAY_" & Id & ".DATAPORT.2.ENABLE=TRUE"))
        Assert.True(ch1.enabled AndAlso ch2.enabled)
        Assert.Empty(Cmd("SET DELAY_" & Id & ".DATAPORT.2.ENABLE=TRUE&"))
        Assert.False(ch1.enabled)
        Assert.True(ch2.enabled)
        Assert.Empty(Cmd("SET DELAY_" & Id & ".DATAPORT.2.ENABLE=FALSE&"))
        Assert.True(ch1.enabled)
        Assert.False(ch2.enabled)
        Assert.Equal("false", SavedUnit().SelectSingleNode("dataPorts/port[controlID=2]/enable").InnerText.ToLower)
        ' TX.<ctlid> picks a sender of channel 1. FALSE turns off only sender 1. FALSE& then turns
        ' sender 2 off and the other back on, while channel 2's senders stay untouched.
        Assert.Empty(Cmd("SET DELAY_" & Id & ".DATAPORT.1.TX.1.ENABLE=FALSE"))
        Assert.Equal({False, True}, ch1.senders.Select(Function(s) s.enabled))
        Assert.Empty(Cmd("SET DELAY_" & Id & ".DATAPORT.1.TX.2.ENABLE=FALSE&"))
        Assert.Equal({True, False}, ch1.senders.Select(Function(s) s.enabled))
        Assert.Equal({True, True}, ch2.senders.Select(Function(s) s.enabled))

        ' Unit TCP data ports: an added port listens and is saved; a second add of it fails. DEL closes every
        ' client of the port, also one whose read ends while DEL closes it; as that race goes either way,
        ' several ports are added and deleted in turn.
        Dim dataPort As Integer
        For round = 1 To 4
            dataPort = FreePort()
            ' The same port twice in one ADD: the first is ADDED and the second FAILED, because
            ' the port is already open.
            Assert.Equal({"STATUS TCPDATAPORT " & dataPort & " ADDED", "STATUS TCPDATAPORT " & dataPort & " FAILED"},
                         Cmd("ADD DELAY_" & Id & ".TCPDATAPORT=" & dataPort & "," & dataPort))
            Assert.True(Listening(dataPort))
            Assert.Equal(CStr(dataPort), SavedUnit().SelectSingleNode("TcpDataControlPort/port").InnerText)
            ' Ten clients, each with a 3 s receive timeout, so the close check below cannot hang.
            Dim dataClients = Enumerable.Range(0, 10).Select(Function(i) New TcpClient("127.0.0.1", dataPort) With {.ReceiveTimeout = 3000}).ToList()
            ' Waits up to 3 s until the shared data-client registry lists all ten on this port.
            ' ToArray copies the list because server threads change it.
            Assert.True(SpinWait.SpinUntil(Function() tcpControlData.AllConnectedClientList.ToArray().Count(Function(x) x.port = dataPort) = dataClients.Count, 3000))
            ' The second item, port 1, was never added, so its DEL reports DEL FAILED while the
            ' real port is DELETED.
            Assert.Equal({"STATUS TCPDATAPORT " & dataPort & " DELETED", "STATUS TCPDATAPORT 1 DEL FAILED"},
                         Cmd("DEL DELAY_" & Id & ".TCPDATAPORT=" & dataPort & ",1"))
            Assert.False(Listening(dataPort))
            ' Read returning 0 means the server closed that client.
            Assert.All(dataClients, Sub(c) Assert.Equal(0, c.GetStream().Read(New Byte(0) {}, 0, 1))) ' every client of the port was closed too
            Assert.Null(SavedUnit().SelectSingleNode("TcpDataControlPort/port"))
        Next
        ' DEL cannot remove the control port itself.
        Assert.Equal({"STATUS TCPCONTROLPORT " & controlPort & " DEL FAILED"}, Cmd("DEL DELAY_" & Id & ".TCPCONTROLPORT=" & controlPort))
        ' An unknown unit id gets the generic error.
        Assert.Equal({"ERROR IN COMMAND"}, Cmd("DEL DELAY_99.TCPDATAPORT=" & dataPort))

        ' SUB / UNSUB decide which broadcasts reach this connection.
        Assert.Equal({"SUB DELAY_" & Id & ".BUILD=TRUE,EXIT=TRUE"}, Cmd("SUB DELAY_" & Id & ".BUILD,EXIT"))
        Assert.Equal({"SUB DELAY_" & Id & ".BUILD=FALSE"}, Cmd("UNSUB DELAY_" & Id & ".BUILD"))
        ' After UNSUB BUILD, only the EXIT subscription remains. The first line read must be EXIT
        ' 1; a delivered BUILD line would have arrived first.
        tcpControl.broadcastmessage("BUILD 1" & vbCrLf, "subtoBuild")
        tcpControl.broadcastmessage("EXIT 1" & vbCrLf, "subtoExit")
        Assert.Equal("EXIT 1", reader.ReadLine())
    End Sub

    ''' <summary>A raw client of port; its address as the server sees it is added to addresses once it is in list.</summary>
    Private Shared Function Peer(port As Integer, list As IList, addresses As List(Of String)) As TcpClient
        ' The client's local endpoint is what the server records as whoConnected, so it is the key
        ' used to find this peer.
        Dim c As New TcpClient("127.0.0.1", port)
        addresses.Add(c.Client.LocalEndPoint.ToString())
        Assert.True(SpinWait.SpinUntil(Function() Snapshot(list).Any(Function(x) x.whoConnected = addresses.Last()), 3000))
        Return c
    End Function

    Private Shared Function Snapshot(list As IList) As Object()
        ' Copies the list while holding its lock, so the array can then be searched without
        ' locking.
        SyncLock list
            Return list.Cast(Of Object).ToArray()
        End SyncLock
    End Function

    <Fact>
    Public Sub ControlClients_SplitCommand_Disconnect_Purge()
        Connect()
        ' A command split across two reads is still one command.
        Dim head = Text.Encoding.ASCII.GetBytes("GET DELAY_" & Id & ".OFF")
        ' The first half waits 300 ms so the server receives it in a separate read. Cmd("SET")
        ' completes OFFSET, and the whole line is answered as one GET reporting 00:00:00.
        client.GetStream().Write(head, 0, head.Length)
        Thread.Sleep(300)
        Assert.Equal({"STATUS DELAY_" & Id & ".OFFSET=00:00:00"}, Cmd("SET"))

        ' addr(0) is the test's own connection. Each Peer call appends the next one, giving
        ' addr(1) and addr(2).
        Dim gone As New Concurrent.ConcurrentQueue(Of String), addr As New List(Of String) From {client.Client.LocalEndPoint.ToString()}
        Dim onGone As tcpControl.whodisconEventHandler = Sub(w) gone.Enqueue(w)
        ' whodiscon is a shared event, so the handler is removed in Finally to keep later tests
        ' from feeding this queue.
        AddHandler tcpControl.whodiscon, onGone
        Try
            Dim list = tcpControl.AllConnectedClientList, others = {Peer(controlPort, list, addr), Peer(controlPort, list, addr)}
            ' The server-side object for the test's own connection, used to disconnect and purge
            ' the others.
            Dim mine As tcpControl = Snapshot(list).First(Function(x) x.whoConnected = addr(0))
            ' Disconnect and purge report the clients they close, and empty both registries.
            Dim ep = addr(1).Split(":"c)
            ' Splits the endpoint text at its colon into address and port, which works for the
            ' IPv4 loopback form.
            mine.disconnectConnected4010Client(ep(0), ep(1))
            Assert.Equal(addr(1), gone.Last())
            ' After the purge, the list must be empty and addr(2) must be reported gone and
            ' removed from the dictionary.
            mine.purgeConnected4010Client()
            Assert.Contains(addr(2), gone)
            Assert.Empty(list)
            Assert.False(tcpControl.AllConnectedClients.ContainsKey(addr(2)))
        Finally
            RemoveHandler tcpControl.whodiscon, onGone
        End Try
    End Sub

    ''' <summary>
    ''' The same disconnect and purge checks for clients of a unit data port, added directly through
    ''' AddTcpDataPort.
    ''' </summary>
    <Fact>
    Public Sub DataClients_Disconnect_Purge()
        Dim dataPort = FreePort()
        Assert.True(unit.AddTcpDataPort(dataPort, Nothing))
        Dim gone As New Concurrent.ConcurrentQueue(Of String), addr As New List(Of String)
        Dim onGone As tcpControlData.whodisconEventHandler = Sub(w) gone.Enqueue(w)
        AddHandler tcpControlData.whodiscon, onGone
        Try
            Dim list = tcpControlData.AllConnectedClientList
            Dim peers = {Peer(dataPort, list, addr), Peer(dataPort, list, addr), Peer(dataPort, list, addr)}
            Dim first As tcpControlData = Snapshot(list).First(Function(x) x.whoConnected = addr(0))
            Dim ep = addr(1).Split(":"c)
            first.disconnectConnected4010Client(ep(0), ep(1))
            Assert.Equal(addr(1), gone.Last())
            first.purgeConnected4010Client()
            Assert.Contains(addr(2), gone)
            Assert.Empty(list)
            Assert.False(tcpControlData.AllConnectedClients.ContainsKey(addr(2)))
        Finally
            RemoveHandler tcpControlData.whodiscon, onGone
            unit.DeleteTcpDataPort(dataPort) ' ends its accept loop, which xunit waits for
        End Try
    End Sub

    <Fact>
    Public Sub ControlServer_FailureRebuildsOnce_StopDoesNot()
        ' A second server on the busy port: one failure, one rebuild request.
        Dim busy As New tcpServer(controlPort, svc.TZDUnits)
        Dim failures, restarts As Integer
        AddHandler busy.RaiseFailure, Sub(p As Integer) failures += 1
        AddHandler busy.RestartService, Sub() restarts += 1
        busy.Listen()
        Assert.Equal(1, failures)
        Assert.Equal(1, restarts)
        ' A deliberate stop (service OnStop) closes the port and does not rebuild it.
        svc.StopBdsControlServer()
        Thread.Sleep(500)
        Assert.Null(svc.tcpControlServer)
        Assert.Equal(0, svc.tcpControlFail)
        Assert.False(Listening(controlPort))
    End Sub

    ''' <summary>
    ''' Closes the client, stops the control server unless a test already did, stops the unit, and
    ''' restores or deletes Settings.xml. Errors while deleting the store are ignored.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        client?.Close()
        If svc.tcpControlServer IsNot Nothing Then svc.StopBdsControlServer()
        unit.StopTZDUnit()
        If savedSettings Is Nothing Then File.Delete(settingsPath) Else File.WriteAllText(settingsPath, savedSettings)
        Try
            Directory.Delete(store, True)
        Catch
        End Try
    End Sub
End Class
