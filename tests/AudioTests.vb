Imports System.IO
Imports System.Reflection
Imports System.Xml

''' <summary>
''' Delay unit audio. Each test builds the service's ASIO path as LoadSettings does:
''' ccAsioOut over the ASIO stand-in (4 channels, 512-frame buffers, which do not divide the store's 10 s blocks, clock sped up, input "ramp":
''' frame n carries n/2^23, so an output sample decodes to the input frame it came from), units loaded by
''' TimeZoneDelay.LoadPlayerSettings from a Settings.xml DelayUnit (input "Input 3", output "Output 3"),
''' then LoadDelayUnits. The output WAV the stand-in writes gives, per output frame m, delay = m - n.
''' </summary>
Public Class AudioTests
    Implements IDisposable

    Private Const Speed As Double = 8
    Private Const Rate As Integer = 48000
    Private Const Buf As Integer = 512
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "tzdaudio-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly wav As String
    Private ReadOnly svc As New TimeZoneDelay

    Public Sub New()
        Directory.CreateDirectory(dir)
        wav = Path.Combine(dir, "out.wav")
        TimeZoneDelay.logger = log4net.LogManager.GetLogger("AudioTests")
        Environment.SetEnvironmentVariable("TZD_ASIO_CHANNELS", "4")
        Environment.SetEnvironmentVariable("TZD_ASIO_BUFFER", CStr(Buf))
        Environment.SetEnvironmentVariable("TZD_ASIO_SPEED", CStr(Speed))
        Environment.SetEnvironmentVariable("TZD_ASIO_SIGNAL", "ramp")
        Environment.SetEnvironmentVariable("TZD_ASIO_OUT", wav)
        SetMailSettings(svc)
        svc.waveMode = TZDUnit.WaveOutputMode.ASIO
    End Sub

    Private Const NoDst As String = "<dstEnabled>False</dstEnabled><dstStartInterval>5</dstStartInterval><dstStartDay>0</dstStartDay><dstStartMonth>3</dstStartMonth><dstStartTime>1:00</dstStartTime>" &
        "<dstEndInterval>5</dstEndInterval><dstEndDay>0</dstEndDay><dstEndMonth>10</dstEndMonth><dstEndTime>2:00</dstEndTime><dstStartOffset>01:00</dstStartOffset>" &
        "<dstEndOffset>00:00</dstEndOffset><timezoneOffset>+01:00</timezoneOffset>"

    Private Function UnitXml(seconds As Integer, Optional dst As String = NoDst) As String
        Return "<configuration><TimeZoneDelay><DelayUnit><FriendlyName>Audio</FriendlyName><WaveinDeviceID>Input 3</WaveinDeviceID><WaveoutDeviceID>Output 3</WaveoutDeviceID>" &
            "<Settings><PlayerID>7</PlayerID><storageLocation>" & dir & "</storageLocation><delayByHours>0</delayByHours><delayByMins>0</delayByMins>" &
            "<delayBySeconds>" & seconds & "</delayBySeconds><delayByMilliseconds>0</delayByMilliseconds><fileStorageCount>2</fileStorageCount>" &
            "<bufferSize>00:02:00</bufferSize><MinDb>-90</MinDb><MaxDb>3</MaxDb><wasapiLatencyMS>20</wasapiLatencyMS><commandListTrigger>True</commandListTrigger>" &
            "<waveOutputMode>ASIO</waveOutputMode><emailGroup>g1</emailGroup><advancedwaveOutLatency>150</advancedwaveOutLatency><advancedwaveOutBuffers>3</advancedwaveOutBuffers>" &
            dst & "</Settings></DelayUnit></TimeZoneDelay></configuration>"
    End Function

    ''' <summary>Loads the unit as LoadPlayerSettings does, maps channels, gives it the licence.</summary>
    Private Function LoadUnit(seconds As Integer, Optional valid As Boolean = True, Optional dst As String = NoDst) As TZDUnit
        If svc._asioout Is Nothing Then svc._asioout = New ccAsioOut(svc.TZDUnits, svc.AsioClear, TimeZoneDelay.logger, dir, "")
        Dim doc As New XmlDocument
        doc.LoadXml(UnitXml(seconds, dst))
        svc.LoadPlayerSettings(doc.SelectNodes("/configuration/TimeZoneDelay/DelayUnit"), doc, 0)
        svc._asioout.LoadDelayUnits()
        Dim u = svc.TZDUnits.Last
        u.EPLicence = New Licence With {.isValid = valid}
        Assert.True(u._audioReady)
        Assert.Equal(2, u.asiooutputoffset)
        Return u
    End Function

    Private Sub StopUnit(u As TZDUnit)
        u.StopTZDUnit()
        SyncLock svc.TZDUnits
            svc.TZDUnits.Remove(u)
        End SyncLock
    End Sub

    ''' <summary>Driver frame position now.</summary>
    Private Function Pos() As Long
        Return svc._asioout.asioSamplePos
    End Function

    ''' <summary>Waits (bounded) until the driver clock has run audioSeconds more.</summary>
    Private Sub RunFor(audioSeconds As Double)
        Dim target = Pos() + CLng(audioSeconds * Rate)
        Dim sw = Stopwatch.StartNew()
        While Pos() < target AndAlso sw.Elapsed.TotalSeconds < audioSeconds / Speed * 4 + 5
            Thread.Sleep(20)
        End While
        Assert.True(Pos() >= target, "ASIO clock stalled")
    End Sub

    ''' <summary>Stops everything and returns (output frame, input frame) for every non-silent frame of the unit's left output.</summary>
    Private Function Measure() As List(Of KeyValuePair(Of Long, Long))
        For Each u In svc.TZDUnits.ToList
            StopUnit(u)
        Next
        StopDriver()
        Dim res As New List(Of KeyValuePair(Of Long, Long))
        Using r As New NAudio.Wave.WaveFileReader(wav)
            Dim ch = r.WaveFormat.Channels
            Dim bytes(CInt(r.Length) - 1) As Byte
            Dim n = r.Read(bytes, 0, bytes.Length)
            For m As Long = 0 To n \ (4 * ch) - 1
                Dim v = BitConverter.ToSingle(bytes, CInt((m * ch + 2) * 4))
                If v <> 0 Then res.Add(New KeyValuePair(Of Long, Long)(m, CLng(v * 8388608.0R)))
            Next
        End Using
        Return res
    End Function

    Private Shared Sub AssertDelay(frames As IEnumerable(Of KeyValuePair(Of Long, Long)), seconds As Double)
        Dim d = frames.Select(Function(f) f.Key - f.Value).ToList
        Assert.True(d.Count > Rate, $"too little audio delayed {seconds} s: {d.Count} frames")
        Dim expected = CLng(seconds * Rate)
        Assert.True(d.All(Function(x) Math.Abs(x - expected) <= Buf), $"delay {d.Min}..{d.Max} frames, expected {expected}")
    End Sub

    <Theory>
    <InlineData(3)>
    <InlineData(25)>
    Public Sub ClickComesOutAfterDelay(seconds As Integer)
        LoadUnit(seconds)
        RunFor(seconds + 4)
        AssertDelay(Measure(), seconds)
    End Sub

    <Fact>
    Public Sub DelayChangeMovesOutput()
        Dim u = LoadUnit(2)
        RunFor(5)
        Dim changeFrom = Pos()
        u.DelayTime = TimeSpan.FromSeconds(22)
        Dim changeTo = Pos()
        Assert.Equal(22, u.delaybyseconds)
        RunFor(24)
        Dim frames = Measure()
        AssertDelay(frames.Where(Function(f) f.Key < changeFrom), 2)
        AssertDelay(frames.Where(Function(f) f.Key > changeTo + Buf), 22)
    End Sub

    <Fact>
    Public Sub MemoryBuffersStopResizeAndSpillFromOffset()
        Dim wf As New NAudio.Wave.WaveFormat(8000, 16, 1)
        Dim p As New ccsBufferProvider(wf)
        p.StopAdd()
        Assert.Equal(0, p.AddSamples(New Byte(9) {}, 0, 10))
        p.StartAdd()
        Assert.Equal(10, p.AddSamples(New Byte(9) {}, 0, 10))
        ' A shrink below the write position leaves the ring usable.
        Dim ring As New DordaTroCircularBuffer(100)
        ring.Write(New Byte(89) {}, 0, 90)
        ring.ReSizeBuffer(50)
        Assert.Equal(10, ring.Write(New Byte(9) {}, 0, 10))
        Assert.Equal(10, ring.Read(New Byte(9) {}, 0, 10, 10))
        ' 1 ms halves hold 16 bytes: 20 bytes from offset 4 spill source bytes 20..23 into the other half.
        Dim pp As New writePingPongProviders(wf, TimeSpan.FromMilliseconds(1))
        Dim src = Enumerable.Range(0, 24).Select(Function(i) CByte(i)).ToArray
        Assert.True(pp.AddSamples(src, 4, 20))
        pp.ToggleBuffer()
        Dim spilled(3) As Byte
        Assert.Equal(4, pp.ReadActive(spilled, 0, 4))
        Assert.Equal(New Byte() {20, 21, 22, 23}, spilled)
    End Sub

    <Fact>
    Public Sub DiskRingResetsAndWrapsAtItsTotal()
        Dim wf As New NAudio.Wave.WaveFormat(8000, 16, 1)
        Dim ring As New DordaTroDiskRingBuffer(32000, 1, 2, wf, dir)
        ring.Write(Enumerable.Repeat(CByte(1), 1000).ToArray, 0, 1000)
        ring.Reset()
        ring.Write(Enumerable.Repeat(CByte(2), 100).ToArray, 0, 100)
        Dim got(99) As Byte
        ring.Read(got, 0, 100)
        Assert.Equal(Enumerable.Repeat(CByte(2), 100).ToArray, got)
        ' A position equal to the ring total (2 files of 16000 bytes) is the ring start.
        ring.JumpForward(31900)
        Assert.Equal(0L, ring._ReadPosition)
        ring.SetReadPosition(32000)
        ring.Write(New Byte(31899) {}, 0, 31900)
        Assert.Equal(32000L, ring._WritePosition)
        ring.dispose()
        ' The restart resumes from the saved position 32000, that is from the ring start.
        ring = New DordaTroDiskRingBuffer(32000, 1, 2, wf, dir)
        Assert.InRange(ring._WritePosition, 0L, 8000L)
        ring.dispose()
    End Sub

    <Fact>
    Public Sub DelayBufferReadsAtOffsetAndWrapsPlaybackPosition()
        Dim wf As New NAudio.Wave.WaveFormat(8000, 16, 1)
        Dim db As New DelayBuffer2(wf, 2, 2, TimeSpan.FromSeconds(60), dir)
        ' Disk mode: playback 1000 bytes before the ring start reads as 1000 bytes before its end.
        db.delayBy = TimeSpan.FromSeconds(30)
        db.readmemoryBuffer.AddSamplesActive(New Byte(999) {}, 0, 1000)
        Assert.Equal(db._Size * 2 - 1000, db._ReadPosition)
        ' Reads at a caller offset, in disk mode from one 10 s block on disk, then in memory mode.
        db.AddSamples(New Byte(159999) {}, 0, 160000)
        db.WaitForFlush()
        db.SetReadPosition(0)
        db.firstScan = True
        Dim out(103) As Byte
        Dim player As NAudio.Wave.IWaveProvider = db
        Assert.Equal(100, player.Read(out, 4, 100))
        db.delayBy = TimeSpan.FromSeconds(1)
        Assert.Equal(100, player.Read(out, 4, 100))
        db.Dispose()
    End Sub

    <Fact>
    Public Sub StoppedUnitRestartsAtOnceWithRingIntact()
        Dim u = LoadUnit(21)
        RunFor(26) ' the last 6 s are still in the write half (10 s blocks) at the stop
        Dim stoppedAt = Pos()
        StopUnit(u)
        Dim split = Pos() + Buf ' input frames below were fed before the stop, the rest after the restart
        LoadUnit(21)
        Dim restartedAt = Pos()
        RunFor(23)
        Dim after = Measure().Where(Function(f) f.Key > restartedAt + Buf).ToList
        ' After the restart the disk ring replays the audio fed before the stop up to its last frame,
        ' then the audio fed after the restart comes out exactly 21 s later.
        Assert.True(after.Where(Function(f) f.Value < split).Max(Function(f) f.Value) >= stoppedAt, "audio fed before the stop lost")
        AssertDelay(after.Where(Function(f) f.Value >= split), 21)
    End Sub

    <Fact>
    Public Sub NotValidLicenceOutputsSilenceAndStoresNothing()
        Dim u = LoadUnit(1, valid:=False)
        RunFor(3)
        Dim enabledAt = Pos()
        u.EPLicence.isValid = True
        RunFor(3)
        Dim frames = Measure()
        ' Silence while disabled, and nothing stored then: the first second after enabling is silent too.
        Assert.DoesNotContain(frames, Function(f) f.Key < enabledAt + Rate - Buf)
        AssertDelay(frames, 1)
    End Sub

    <Fact>
    Public Sub StartInsideDstWindowAddsStartOffset()
        ' Window: today 0:00 to 23:59 in the machine's own zone; start offset one minute.
        Dim now = DateTime.Now
        Dim off = TimeZoneInfo.Local.GetUtcOffset(now)
        Dim rule = $"<Interval>{(now.Day - 1) \ 7 + 1}</Interval><Day>{CInt(now.DayOfWeek)}</Day><Month>{now.Month}</Month>"
        Dim u = LoadUnit(4, dst:="<dstEnabled>True</dstEnabled>" & rule.Replace("<", "<dstStart").Replace("<dstStart/", "</dstStart") & "<dstStartTime>0:00</dstStartTime>" &
            rule.Replace("<", "<dstEnd").Replace("<dstEnd/", "</dstEnd") & "<dstEndTime>23:59</dstEndTime><dstStartOffset>00:01</dstStartOffset><dstEndOffset>00:00</dstEndOffset>" &
            "<timezoneOffset>" & If(off < TimeSpan.Zero, "-", "+") & off.Duration.ToString("hh\:mm") & "</timezoneOffset>")
        Assert.Equal(TimeSpan.FromSeconds(64), u.DelayTime)
        Assert.Equal(64, u.GetDelayTime())
        Assert.Equal(4, u.delaybyseconds)
        Assert.Equal(0, u.delaybymins)
    End Sub

    <Fact>
    Public Sub SettingsRoundTrip()
        Dim settingsFile = Path.Combine(Path.GetDirectoryName(GetType(TimeZoneDelay).Assembly.Location), "Settings.xml")
        Dim keep As String = If(File.Exists(settingsFile), File.ReadAllText(settingsFile), Nothing)
        Dim original As New XmlDocument
        original.LoadXml(UnitXml(4).Replace("<configuration>", "<configuration><globalSettings><mailServer/><mailPort/><mailAuth/><mailUser/><mailPass/><mailFrom/><mailGroups/></globalSettings>"))
        original.Save(settingsFile)
        Dim u = LoadUnit(4)
        u.DelayTime = TimeSpan.FromSeconds(4)
        svc.SaveSettings()
        StopUnit(u)
        Dim saved As New XmlDocument
        saved.Load(settingsFile)
        If keep IsNot Nothing Then File.WriteAllText(settingsFile, keep)
        Dim before = original.SelectSingleNode("//DelayUnit")
        Dim after = saved.SelectSingleNode("//DelayUnit")
        For Each el As XmlNode In before.SelectNodes(".//*[not(*)]")
            Dim p = If(el.ParentNode.Name = "Settings", "Settings/", "") & el.Name
            Assert.Equal(p & "=" & el.InnerText, p & "=" & after.SelectSingleNode(p)?.InnerText)
        Next
        StopDriver()
    End Sub

    Private Sub StopDriver()
        If svc._asioout IsNot Nothing Then svc._asioout.StopAsio()
        svc._asioout = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            For Each u In svc.TZDUnits.ToList
                StopUnit(u)
            Next
            StopDriver()
            Directory.Delete(dir, True)
        Catch ex As Exception
        End Try
    End Sub

    <Fact>
    Public Sub StopPlayingStopsTheDriverAndStopAsioDetachesItsHandlers()
        LoadUnit(1)
        Dim drv = svc._asioout._asioout
        svc._asioout.StopPlaying()
        Assert.Equal(NAudio.Wave.PlaybackState.Stopped, drv.PlaybackState)
        svc._asioout.PlayAsio()
        RunFor(0.5)
        StopDriver()
        For Each ev In {"AudioAvailableEvent", "PlaybackStoppedEvent", "PlaybackStartEvent", "PlaybackPausedEvent"}
            Assert.Null(drv.GetType().GetField(ev, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(drv))
        Next
    End Sub

    <Fact>
    Public Sub PingPongShortWriteGoesOnInTheOtherHalf()
        ' 1 ms of float stereo: 384 bytes per half.
        Dim p As New readPingPongProviders(NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(Rate, 2), TimeSpan.FromMilliseconds(1))
        Dim data = Enumerable.Range(0, 500).Select(Function(i) CByte(i Mod 251)).ToArray
        p.AddSamples(data, 0, data.Length)
        Dim back(data.Length - 1) As Byte
        p.Read(back, 0, back.Length)
        Assert.Equal(data, back)
    End Sub

    <Fact>
    Public Sub RateCountersKeepStoredHistoryAndTakeAnySampleSize()
        Dim log = TimeZoneDelay.logger
        Dim stored = Enumerable.Range(1, 3).Select(Function(i) New sampleRateRecord(47000, 47000, DateTime.Now.AddMinutes(i * 10 - 40))).ToList
        Dim c As New sampleRateInCounter(NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(Rate, 2), log, stored, True)
        Assert.Equal(3, c.getSampleRate.Where(Function(r) r.sampleRate = 47000).Count)
        Assert.Equal(144, c.getSampleRate.Count)
        For Each bits In {8, 24}
            Dim fmt As New NAudio.Wave.WaveFormat(Rate, bits, 2)
            Assert.False(New sampleRateInCounter(fmt, log).addSamples(4096, 0))
            Dim src As New NAudio.Wave.BufferedWaveProvider(fmt)
            Assert.Equal(4096, New sampleRateOutCounter(src).Read(New Byte(4095) {}, 0, 4096))
        Next
    End Sub
End Class
