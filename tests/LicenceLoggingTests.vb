Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports log4net

Public Class LicenceLoggingTests

    ''' <summary>
    ''' Points the shared static logger at "TimeDelayLogger" at level ALL, as OnStart does, so that
    ''' anything a test calls logs through that named logger.
    ''' </summary>
    Private Shared Function NewService() As TimeZoneDelay
        ' As OnStart: the shared service logger at level ALL.
        TimeZoneDelay.logger = LogManager.GetLogger("TimeDelayLogger")
        Logger4net.SetLevel("TimeDelayLogger", "ALL")
        Return New TimeZoneDelay()
    End Function


    ''' <summary>
    ''' Polls every 200 ms (Poll counts in microseconds) for up to 3 s. It returns True as soon as
    ''' one datagram's UTF-8 text contains expected. Datagrams without it are read and dropped, so
    ''' earlier messages in any order do no harm.
    ''' </summary>
    Private Shared Function ReceiveUntil(udp As UdpClient, expected As String) As Boolean
        Dim until = DateTime.Now.AddSeconds(3)
        While DateTime.Now < until
            If udp.Client.Poll(200000, SelectMode.SelectRead) Then
                Dim from As IPEndPoint = Nothing
                If Text.Encoding.UTF8.GetString(udp.Receive(from)).Contains(expected) Then Return True
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' The settings turn syslog on towards a local UDP socket and declare units A and B. Without a
    ''' licence, LoadSettings must still run to its end and load no unit. Syslog must deliver while
    ''' enabled and stop once syslogEnabled goes False.
    ''' </summary>
    <Fact>
    Public Sub LoadSettings_RefusedLicence_LoadsNoUnit_SyslogFollowsSettings()
        Dim svc = NewService()
        Dim settingsFile = Path.Combine(svc._defaultLocations, "Settings.xml")
        ' Port 0 lets the OS choose a free UDP port. The port is read back from the bound socket
        ' and written into the settings, so the service sends its syslog there.
        Using syslog As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim port = CType(syslog.Client.LocalEndPoint, IPEndPoint).Port
            File.WriteAllText(settingsFile,
                "<configuration><globalSettings><syslogEnabled>true</syslogEnabled>" &
                "<syslogRemoteAddress>127.0.0.1</syslogRemoteAddress><syslogRemotePort>" & port & "</syslogRemotePort>" &
                "</globalSettings><TimeZoneDelay>" &
                "<DelayUnit><Settings><name>A</name></Settings></DelayUnit>" &
                "<DelayUnit><Settings><name>B</name></Settings></DelayUnit>" &
                "</TimeZoneDelay></configuration>")
            ' A free web port, so the HTTP thread that LoadSettings starts can bind without
            ' clashing with another listener.
            svc.WebPort = FreePort()
            Try
                svc.LoadDatabase()
                svc.LoadSettings(New ReloadSettings With {.delayunits = svc.TZDUnits, .reload = False})

                Assert.NotNull(svc.HTTPThread) ' LoadSettings ran to its end
                Assert.Equal(0, svc.PlayerCount)
                Assert.Empty(svc.TZDUnits)
                Assert.True(ReceiveUntil(syslog, "External Syslog Enabled"))

                ' Lets the HTTP thread finish starting, then drains every queued datagram. After
                ' that, only a message sent once syslog is off could make the one-second poll
                ' below readable.
                svc.HTTPThread.Join(5000)
                While syslog.Available > 0
                    syslog.Receive(Nothing)
                End While
                svc.syslogEnabled = False
                TimeZoneDelay.logger.Info("after syslog off")
                ' Poll waits 1,000,000 µs = 1 s. Nothing readable means the Info line above was
                ' not forwarded to syslog.
                Assert.False(syslog.Client.Poll(1000000, SelectMode.SelectRead))
            Finally
                ' Teardown stops each thread, server, timer and output the load may have started,
                ' using null-conditional calls where one may not exist. It then deletes
                ' Settings.xml so the next test starts without it.
                svc.syslogEnabled = False
                svc.HTTPThread?.Join(5000)
                svc.http?.Stop()
                svc.commandListThread?.Join(2000)
                svc.commandTimer?.Stop()
                svc.wsheartbeat.Stop()
                svc.logpurge.Stop()
                svc.licencetimer.Stop()
                svc._asioout?.StopAsio()
                svc.db?.Dispose()
                File.Delete(settingsFile)
            End Try
        End Using
    End Sub

    ''' <summary>/restart runs RestartThread: OnStop, then OnStart over the same Settings.xml.</summary>
    <Fact>
    Public Sub Restart_KeepsOneMailGroupBladeConnectionAndFileAppenderEach()
        ' Starts the service, restarts it through RestartThread, and checks that the second start
        ' added no second blade, mail group or rolling file appender.
        Dim svc = NewService()
        Dim settingsFile = Path.Combine(svc._defaultLocations, "Settings.xml")
        ' Each start of the service must produce one connection accepted here. The connection from
        ' the first start is kept to check that the restart closed it.
        Dim blade As New TcpListener(IPAddress.Loopback, 55776)
        blade.Start()
        File.WriteAllText(settingsFile,
            "<configuration><globalSettings><webPort>" & FreePort() & "</webPort><tcpControl>" & FreePort() & "</tcpControl>" &
            "<mailServer/><mailPort>25</mailPort><mailAuth>false</mailAuth><mailUser/><mailPass/><mailFrom/>" &
            "<mailGroups><mailGroup><name>ops</name><guid>m1</guid><addresss><address>ops@localhost</address></addresss></mailGroup></mailGroups>" &
            "<wheatstoneBlade><blade><address>127.0.0.1</address><guid>b1</guid><name>blade</name></blade></wheatstoneBlade>" &
            "</globalSettings><TimeZoneDelay/></configuration>")
        Dim connections As New List(Of TcpClient)
        ' Runs after each start. It accepts one connection within 10 s and keeps it, then waits up
        ' to 10 s until both the HTTP server and the TCP control server exist, so the next step
        ' does not race the start.
        Dim started = Sub()
                          Dim c = blade.AcceptTcpClientAsync()
                          Assert.True(c.Wait(10000), "the blade got no connection")
                          connections.Add(c.Result)
                          Assert.True(SpinWait.SpinUntil(Function() svc.http IsNot Nothing AndAlso svc.tcpControlServer IsNot Nothing, 10000))
                      End Sub
        Try
            ' OnStart is not public, so it is invoked by reflection with an empty String() as its
            ' one argument.
            GetType(TimeZoneDelay).GetMethod("OnStart", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(svc, {New String() {}})
            started()
            svc.RestartThread()
            started()
            ' The first start's connection was closed: it reads to its end.
            connections(0).ReceiveTimeout = 5000
            ' Read returns 0 only after the peer closes. A connection left open would throw on the
            ' 5 s ReceiveTimeout and fail the test.
            While connections(0).GetStream().Read(New Byte(1023) {}, 0, 1024) > 0
            End While
            Assert.Single(svc.wheatstoneblades)
            Assert.Single(svc.mailGroups)
            ' Counts RollingFileAppender instances on each named logger. Appenders added again on
            ' restart would make the count two.
            For Each name In {"TimeDelayLogger", "AxiaLogger", "WheatstoneLogger"}
                Assert.Single(CType(LogManager.GetLogger(name).Logger, Repository.Hierarchy.Logger).Appenders.OfType(Of Appender.RollingFileAppender))
            Next
        Finally
            GetType(TimeZoneDelay).GetMethod("OnStop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(svc, Nothing)
            svc.logpurge.Stop()
            svc.licencetimer.Stop()
            svc.db?.Dispose()
            blade.Stop()
            File.Delete(settingsFile)
        End Try
    End Sub

    <Fact>
    Public Sub CheckLicenceThreaded_WithoutLicence_DoesNotThrow()
        ' Passes as long as no exception escapes the licence check when no licence is present.
        NewService().CheckLicenceThreaded()
    End Sub

    <Fact>
    Public Sub GetNextID_GivesLowestFreeId()
        ' Units with ids 1 and 3 leave 2 as the lowest free id, so GetNextID must fill that gap
        ' rather than return 4.
        Dim units As New List(Of TZDUnit)
        For Each id In {1, 3}
            units.Add(New TZDUnit(New TZDUnitSettings, Nothing, id, Nothing, Nothing))
        Next
        Assert.Equal(2, Helpers.GetNextID(units))
    End Sub

    <Fact>
    Public Sub CreateFileAppender_TwoLoggersShareOneFile()
        ' A folder unique to this run, deleted recursively in Finally.
        Dim dir = Path.Combine(Path.GetTempPath(), "tzd-log-" & Guid.NewGuid().ToString("N"))
        Dim logFile = Path.Combine(dir, "shared.log")
        Dim pairs As New List(Of Tuple(Of ILog, Appender.IAppender))
        Try
            ' As two connections of one class: one logger and one appender each, one file.
            For Each id In {"A", "B"}
                Dim log = LogManager.GetLogger("LicenceTestAppender" & id)
                Logger4net.SetLevel("LicenceTestAppender" & id, "INFO")
                ' Two appenders with different names write the same file. Both lines appearing
                ' shows that both appenders can write to it while attached together.
                Dim app = Logger4net.CreateFileAppender("LicenceTestAppender_" & id, logFile)
                Logger4net.AddAppender2(log, app)
                pairs.Add(Tuple.Create(log, app))
            Next
            pairs(0).Item1.Info("line from A")
            pairs(1).Item1.Info("line from B")
            Dim text = File.ReadAllText(logFile)
            Assert.Contains("line from A", text)
            Assert.Contains("line from B", text)
        Finally
            ' Each appender is detached from its logger before the folder is deleted.
            For Each p In pairs
                Logger4net.RemoveAppender2(p.Item1, p.Item2)
            Next
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' A file in a logs subfolder, dated keepsLogsForDays + 1 days back, must be purged. A fresh
    ''' file at the top of logs must stay. For example, with keepsLogsForDays = 30 the old file is
    ''' 31 days old.
    ''' </summary>
    <Fact>
    Public Sub CheckLogPurge_DeletesOldFile_KeepsNewOne()
        Dim svc = NewService()
        Dim subDir = Path.Combine(svc._defaultLocations, "logs", "licencetest")
        Directory.CreateDirectory(subDir)
        Dim oldFile = Path.Combine(subDir, "old.log")
        Dim newFile = Path.Combine(svc._defaultLocations, "logs", "licencetest-new.log")
        Try
            File.WriteAllText(oldFile, "old")
            File.SetLastWriteTime(oldFile, DateTime.Now.AddDays(-(svc.keepsLogsForDays + 1)))
            File.WriteAllText(newFile, "new")
            svc.CheckLogPurge()
            Assert.False(File.Exists(oldFile))
            Assert.True(File.Exists(newFile))
        Finally
            svc.logpurge.Stop()
            File.Delete(newFile)
            Directory.Delete(subDir, True)
        End Try
    End Sub

    ''' <summary>
    ''' GetLogs returns paths relative to the application folder with forward slashes, from the top
    ''' of logs and from its subfolders, newest first. inner.log is written now and top is backdated
    ''' 5 minutes, so inner must come first.
    ''' </summary>
    <Fact>
    Public Sub GetLogs_ListsBothFolders_NewestFirst()
        Dim logs = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs")
        Directory.CreateDirectory(Path.Combine(logs, "licencetest"))
        Dim top = Path.Combine(logs, "licencetest-top.log")
        Dim inner = Path.Combine(logs, "licencetest", "inner.log")
        Try
            File.WriteAllText(top, "top")
            File.SetLastWriteTime(top, DateTime.Now.AddMinutes(-5))
            File.WriteAllText(inner, "inner")
            Dim list = Helpers.GetLogs()
            Assert.Contains("logs/licencetest-top.log", list)
            Assert.Contains("logs/licencetest/inner.log", list)
            Assert.True(list.IndexOf("logs/licencetest/inner.log") < list.IndexOf("logs/licencetest-top.log"))
        Finally
            File.Delete(top)
            Directory.Delete(Path.Combine(logs, "licencetest"), True)
        End Try
    End Sub
End Class
