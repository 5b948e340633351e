Imports System.Threading
Imports NAudio.Wave
Imports MailKit.Net.Smtp
Imports MimeKit

''' <summary>
''' Per-unit settings object handed to the constructor; the unit keeps its settings in its own members.
''' </summary>
Public Class TZDUnitSettings
End Class

''' <summary>
''' One delay unit: live audio in, the same audio out DelayTime later. The store is DelayBuffer2
''' (memory ring up to 20 s, disk ring beyond). In ASIO mode ccAsioOut feeds AddSamples and reads
''' GetOutput once per callback; in WAVEOUT mode the unit opens its own NAudio devices.
''' </summary>
Partial Public Class TZDUnit

    Public Enum WaveOutputMode
        WAVEOUT
        ASIO
    End Enum

    '--- persisted / identity
    Public playerid As Integer
    Public TZDUnitName As String = ""
    Public TZDUnitGuid As Guid = Guid.NewGuid
    Public EmailGroup As String = ""
    Public WaveInDeviceID As String = ""
    Public WaveOutDeviceID As String = ""
    Public _waveinDeviceString As String = ""
    Public _waveoutDeviceString As String = ""
    Public advancedwaveOutLatency As Integer = 300
    Public advancedwaveOutBuffers As Integer = 2
    Public WasapiLatency As Integer = 0
    Public websocket As Integer = 0
    Public filestorage As String = ""
    Public filestoragecount As Integer = 8
    Public bufferSize As TimeSpan = New TimeSpan(1, 0, 0, 0)
    Public delaybyhours As Integer = 0
    Public delaybymins As Integer = 0
    Public delaybyseconds As Integer = 0
    Public delaybymilliseconds As Integer = 0
    Public useComputerTimeOffset As Boolean = False
    Public MinDb As Integer = -96
    Public MaxDb As Integer = 0
    Public dst As New dstObject
    Public EPLicence As Licence
    Public WaveOutMode As WaveOutputMode = WaveOutputMode.ASIO
    Public asioinputs As New List(Of WaveOutOptions)
    Public asiooutputs As New List(Of WaveOutOptions)
    Public asioinputoffset As Integer = 0
    Public asiooutputoffset As Integer = 0
    Public asioplaystate As PlaybackState = PlaybackState.Stopped

    '--- audio / status
    Public _audioReady As Boolean = False
    Public inLeftDB As Integer
    Public inRightDB As Integer
    Public outLeftDB As Integer
    Public outRightDB As Integer
    Public _globalWaveFormat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)

    Public Event SaveSettings()
    Public Event BroadcastMessage(message As String)
    Public Event BroadcastPllMessage(message As String)
    Public Event ClearAsioOutput(index As Integer)
    ''' <summary>Raised per buffer with the unit's input PCM (for the web /listen route).</summary>
    Public Event LiveAudio As EventHandler(Of WaveInEventArgs)
    ''' <summary>Raised per buffer with the unit's delayed output PCM.</summary>
    Public Event DelayedAudio As EventHandler(Of WaveInEventArgs)

    Private ReadOnly log As log4net.ILog
    Private ReadOnly mailsettings As EmailSettings
    Private ReadOnly parent As TimeZoneDelay
    Private ReadOnly _lifeLock As New Object
    Private delayBuffer As DelayBuffer2
    Private _output As UnitOutput
    Private waveIn As WaveInEvent
    Private waveOut As WaveOutEvent
    Private _dstOffset As TimeSpan = TimeSpan.Zero
    Private _loadGeneration As Integer = 0
    Private _appliedFrames As Long = 0
    Private _lastPll As DateTime = DateTime.MinValue
    Private _bufferFrames As Integer = 480
    Private _anchorPos As Long = -1
    Private _anchorNs As Long = 0

    Public Sub New(settings As TZDUnitSettings, logger As log4net.ILog, playerid As Integer, mailsettings As EmailSettings, parent As TimeZoneDelay)
        Me.log = logger
        Me.playerid = playerid
        Me.mailsettings = mailsettings
        Me.parent = parent
        _output = New UnitOutput(Me)
        inLeftDB = MinDb : inRightDB = MinDb : outLeftDB = MinDb : outRightDB = MinDb
    End Sub

    ''' <summary>Legacy setting: the ring length in hours.</summary>
    Public Property bufferSizeHours As Double
        Get
            Return bufferSize.TotalHours
        End Get
        Set(value As Double)
            bufferSize = TimeSpan.FromHours(value)
        End Set
    End Property

    ''' <summary>True while the unit has no valid licence: silence out, no input stored, no commands.</summary>
    Friend ReadOnly Property IsDisabled As Boolean
        Get
            Return EPLicence Is Nothing OrElse Not EPLicence.isValid
        End Get
    End Property

    Public ReadOnly Property DelayDivisor As Integer
        Get
            Return _globalWaveFormat.SampleRate
        End Get
    End Property

    Public ReadOnly Property _ReadPosition As Long
        Get
            Dim db = delayBuffer
            If db Is Nothing Then Return 0
            Try
                Return db._ReadPosition
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property _WritePosition As Long
        Get
            Dim db = delayBuffer
            If db Is Nothing Then Return 0
            Try
                Return db._WritePosition
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property _Size As Long
        Get
            Dim db = delayBuffer
            If db Is Nothing Then Return 0
            Try
                Return db._Size
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The delay in force: the saved base delay plus the daylight-saving offset now in force.
    ''' Setting it moves the read position and writes the base fields back.
    ''' </summary>
    Public Property DelayTime As TimeSpan
        Get
            Return New TimeSpan(0, delaybyhours, delaybymins, delaybyseconds, delaybymilliseconds) + _dstOffset
        End Get
        Set(value As TimeSpan)
            SetDelay(value, _dstOffset)
        End Set
    End Property

    ''' <summary>
    ''' Sets the delay in force with DST offset offset; False when the base would be negative or the
    ''' ring cannot hold it (bufferSize ≥ delay + 30 s: 20 s prefetch + 10 s unflushed).
    ''' </summary>
    Private Function SetDelay(value As TimeSpan, offset As TimeSpan) As Boolean
        Dim base As TimeSpan = value - offset
        If value < TimeSpan.Zero OrElse base < TimeSpan.Zero OrElse value > bufferSize - TimeSpan.FromSeconds(30) Then
            log?.Warn("Delay Unit " & playerid & ": delay " & value.ToString & " (offset " & offset.ToString & ") rejected (buffer " & bufferSize.ToString & ")")
            Return False
        End If
        ' Under the lock UpdateDriftServo reads them in.
        SyncLock UnitsLock
            _dstOffset = offset
            delaybyhours = CInt(Math.Truncate(base.TotalHours))
            delaybymins = base.Minutes
            delaybyseconds = base.Seconds
            delaybymilliseconds = base.Milliseconds
            ApplyDelay(value)
        End SyncLock
        SyncLock commandQueue
            For Each c In commandQueue
                If c.datatype <> CommandList.CommandType.TZD Then c.UpdateDelayTime(GetDelayTime())
            Next
        End SyncLock
        RaiseEvent BroadcastMessage(StatusMessage("delaytime"))
        Return True
    End Function

    Public Function GetDelayTime() As Integer
        Return CInt(Math.Floor(DelayTime.TotalSeconds))
    End Function

    Private ReadOnly Property UnitsLock As Object
        Get
            If parent IsNot Nothing Then Return parent.TZDUnits
            Return _lifeLock
        End Get
    End Property

    ''' <summary>Web console message, shaped as the service's own (TimeZoneDelay.ReloadPlayer): [{"msg":"{guid, status}"}].</summary>
    Private Function StatusMessage(status As String) As String
        Dim msg As New Newtonsoft.Json.Linq.JObject(
            New Newtonsoft.Json.Linq.JProperty("guid", TZDUnitGuid.ToString),
            New Newtonsoft.Json.Linq.JProperty("playerid", playerid),
            New Newtonsoft.Json.Linq.JProperty("status", status),
            New Newtonsoft.Json.Linq.JProperty("delaytime", DelayTime.ToString))
        Dim jarray As New Newtonsoft.Json.Linq.JArray
        jarray.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("msg", msg.ToString(Newtonsoft.Json.Formatting.None))))
        Return jarray.ToString()
    End Function

    '--- audio path

    ''' <summary>
    ''' Sets the store to play delay behind the writer. Callers hold the units lock.
    ''' </summary>
    Private Sub ApplyDelay(delay As TimeSpan)
        SetDistance(CLng(Math.Round(delay.TotalSeconds * _globalWaveFormat.SampleRate)))
    End Sub

    Private Sub SetDistance(frames As Long)
        Dim db = delayBuffer
        If db Is Nothing Then Return
        Dim wf = _globalWaveFormat
        db.delayBy = TimeSpan.FromTicks(CLng(Math.Round(frames * 10000000.0R / wf.SampleRate)))
        Dim total As Long = db._Size * db.filestoragecount
        db.WaitForFlush()
        Dim pos As Long = (db._WritePosition - frames * wf.BlockAlign) Mod total
        If pos < 0 Then pos += total
        db.SetReadPosition(CULng(pos))
        db.firstScan = True
        _appliedFrames = frames
    End Sub

    ''' <summary>Input from ccAsioOut (or the unit's WaveIn): levels, then into the store.</summary>
    Public Sub AddSamples(buffer As Byte(), count As Integer)
        Dim db = delayBuffer
        If buffer Is Nothing OrElse db Is Nothing OrElse IsDisabled Then Return
        MeasureLevels(buffer, count, inLeftDB, inRightDB)
        _bufferFrames = count \ _globalWaveFormat.BlockAlign
        db.AddSamples(buffer, 0, count)
        RaiseEvent LiveAudio(Me, New WaveInEventArgs(buffer, count))
    End Sub

    ''' <summary>The unit's delayed output (same format as the input).</summary>
    Public Function GetOutput() As IWaveProvider
        Return _output
    End Function

    Private Sub MeasureLevels(buffer As Byte(), count As Integer, ByRef left As Integer, ByRef right As Integer)
        Dim wf = _globalWaveFormat
        Dim peakL As Double = 0, peakR As Double = 0
        Dim blockAlign As Integer = wf.BlockAlign
        Dim bytesPerSample As Integer = wf.BitsPerSample \ 8
        Dim i As Integer = 0
        While i + blockAlign <= count
            Dim l As Double, r As Double
            If wf.Encoding = WaveFormatEncoding.IeeeFloat Then
                l = BitConverter.ToSingle(buffer, i)
                r = If(wf.Channels > 1, BitConverter.ToSingle(buffer, i + bytesPerSample), l)
            Else
                l = BitConverter.ToInt16(buffer, i) / 32768.0R
                r = If(wf.Channels > 1, BitConverter.ToInt16(buffer, i + bytesPerSample) / 32768.0R, l)
            End If
            peakL = Math.Max(peakL, Math.Abs(l))
            peakR = Math.Max(peakR, Math.Abs(r))
            i += blockAlign
        End While
        left = ToDb(peakL)
        right = ToDb(peakR)
    End Sub

    Private Function ToDb(peak As Double) As Integer
        If peak <= 0 OrElse Double.IsNaN(peak) Then Return MinDb
        Dim db As Double = 20 * Math.Log10(peak)
        Return CInt(Math.Max(MinDb, Math.Min(MaxDb, Math.Round(db))))
    End Function

    ''' <summary>
    ''' Reads the store for the output; silence while disabled or not ready.
    ''' </summary>
    Private Class UnitOutput
        Implements IWaveProvider
        Private ReadOnly unit As TZDUnit
        Public Sub New(unit As TZDUnit)
            Me.unit = unit
        End Sub
        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
            Get
                Return unit._globalWaveFormat
            End Get
        End Property
        Public Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            Dim db = unit.delayBuffer
            If db Is Nothing OrElse Not unit._audioReady OrElse unit.IsDisabled Then
                Array.Clear(buffer, offset, count)
                unit.outLeftDB = unit.MinDb : unit.outRightDB = unit.MinDb
                Return count
            End If
            Dim tmp As Byte() = buffer
            If offset <> 0 Then tmp = New Byte(count - 1) {}
            Dim bytesRead As Integer = CType(db, IWaveProvider).Read(tmp, 0, count)
            If bytesRead < count Then Array.Clear(tmp, bytesRead, count - bytesRead)
            If offset <> 0 Then System.Buffer.BlockCopy(tmp, 0, buffer, offset, count)
            unit.MeasureLevels(tmp, count, unit.outLeftDB, unit.outRightDB)
            unit.RaiseDelayedAudio(tmp, count)
            Return count
        End Function
    End Class

    Private Sub RaiseDelayedAudio(buffer As Byte(), count As Integer)
        RaiseEvent DelayedAudio(Me, New WaveInEventArgs(buffer, count))
    End Sub

    '--- daylight saving

    ''' <summary>
    ''' A TZD command came due: the delay becomes base + offset (signed "hh:mm").
    ''' </summary>
    Friend Sub ApplyDstOffset(offset As String)
        Dim off As TimeSpan = ParseOffset(offset)
        If Not SetDelay(DelayTime - _dstOffset + off, off) Then Return
        Dim now As DateTime = DateTime.UtcNow
        If offset = dst.StartOffset AndAlso now >= CDate(dst.StartDate) Then dst.dstStart.hasRun = True
        If offset = dst.EndOffset AndAlso now >= CDate(dst.EndDate) Then dst.dstEnd.hasRun = True
        log?.Info("Delay Unit " & playerid & ": daylight saving offset " & offset & ", delay " & DelayTime.ToString)
        RaiseEvent SaveSettings()
    End Sub

    Private Shared Function ParseOffset(offset As String) As TimeSpan
        If String.IsNullOrEmpty(offset) Then Return TimeSpan.Zero
        Dim s As String = offset.Trim
        Dim neg As Boolean = s.StartsWith("-")
        Dim t As TimeSpan = TimeSpan.Zero
        TimeSpan.TryParse(s.TrimStart("+"c, "-"c), t)
        Return If(neg, t.Negate, t)
    End Function

    ''' <summary>
    ''' Applies the offset in force now and queues a TZD command for each transition still ahead this year.
    ''' </summary>
    Private Sub ScheduleDst()
        _dstOffset = TimeSpan.Zero
        If Not dst.enabled Then Return
        Dim startUtc As DateTime = dst.StartDate
        Dim endUtc As DateTime = dst.EndDate
        Dim now As DateTime = DateTime.UtcNow
        Dim inside As Boolean = If(startUtc <= endUtc, now >= startUtc AndAlso now < endUtc, now >= startUtc OrElse now < endUtc)
        Dim off As TimeSpan = ParseOffset(If(inside, dst.StartOffset, dst.EndOffset))
        SetDelay(DelayTime + off, off)
        For Each transition In {New KeyValuePair(Of DateTime, String)(startUtc, dst.StartOffset), New KeyValuePair(Of DateTime, String)(endUtc, dst.EndOffset)}
            If transition.Key > now Then
                Dim cmd As New CommandList(CommandList.CommandType.TZD, New tzddata With {.offset = transition.Value}, Nothing, 0)
                cmd.UpdateExecutionTime(DateTime.SpecifyKind(transition.Key, DateTimeKind.Utc).ToLocalTime.ToString("s"), TimeSpan.Zero)
                SyncLock commandQueue
                    commandQueue.Add(cmd)
                End SyncLock
            End If
        Next
    End Sub

    '--- life cycle

    ''' <summary>
    ''' Builds the store, sets the delay, starts data ports, opens wave devices (WAVEOUT), schedules
    ''' DST and only then marks the unit ready. Logs and survives any error.
    ''' </summary>
    Public Sub StartLoad()
        Dim generation As Integer
        SyncLock _lifeLock
            _loadGeneration += 1
            generation = _loadGeneration
        End SyncLock
        Try
            If WaveOutMode = WaveOutputMode.ASIO Then
                _globalWaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
                _waveinDeviceString = DeviceName(asioinputs, WaveInDeviceID)
                _waveoutDeviceString = DeviceName(asiooutputs, WaveOutDeviceID)
            Else
                _globalWaveFormat = New WaveFormat(48000, 16, 2)
                _waveinDeviceString = DeviceName(Helpers.GetWaveInDevices(), WaveInDeviceID)
                _waveoutDeviceString = DeviceName(Helpers.GetWaveOutDevices(), WaveOutDeviceID)
            End If
            inLeftDB = MinDb : inRightDB = MinDb : outLeftDB = MinDb : outRightDB = MinDb

            Dim db As New DelayBuffer2(_globalWaveFormat, playerid, filestoragecount, bufferSize, filestorage)
            SyncLock _lifeLock
                If generation <> _loadGeneration Then
                    ' Stopped while the store was being built.
                    db.Dispose()
                    Return
                End If
                delayBuffer = db
            End SyncLock
            Try
                ScheduleDst()
            Catch ex As Exception
                log?.Error("Delay Unit " & playerid & " daylight saving rule: " & ex.Message)
            End Try
            SyncLock UnitsLock
                ApplyDelay(DelayTime)
            End SyncLock

            StartDataPorts()

            If WaveOutMode = WaveOutputMode.WAVEOUT Then OpenWaveDevices()

            Dim stale As Boolean
            SyncLock UnitsLock
                stale = generation <> _loadGeneration
                If Not stale Then _audioReady = True
            End SyncLock
            If stale Then
                ' Stopped while starting: undo what this start opened.
                StopTZDUnit()
                Return
            End If
            log?.Info("Delay Unit " & playerid & " (" & TZDUnitName & ") started, delay " & DelayTime.ToString & ", " & WaveOutMode.ToString)
            RaiseEvent BroadcastMessage(StatusMessage("started"))
        Catch ex As Exception
            log?.Error("Delay Unit " & playerid & " failed to start: " & ex.ToString)
        End Try
    End Sub

    Private Shared Function DeviceName(list As List(Of WaveOutOptions), id As String) As String
        If list Is Nothing OrElse String.IsNullOrEmpty(id) Then Return If(id, "")
        Dim byName = list.Find(Function(x) x.FriendlyName = id)
        If byName IsNot Nothing Then Return byName.FriendlyName
        Dim number As Integer
        If Integer.TryParse(id, number) Then
            Dim byId = list.Find(Function(x) x.ID = number)
            If byId IsNot Nothing Then Return byId.FriendlyName
        End If
        Return id
    End Function

    ''' <summary>WAVEOUT mode: the unit's own NAudio input and output over the same store.</summary>
    Private Sub OpenWaveDevices()
        Dim inDev As Integer = DeviceIndex(Helpers.GetWaveInDevices(), WaveInDeviceID)
        Dim outDev As Integer = DeviceIndex(Helpers.GetWaveOutDevices(), WaveOutDeviceID)
        waveIn = New WaveInEvent With {.DeviceNumber = inDev, .WaveFormat = _globalWaveFormat, .BufferMilliseconds = 50}
        AddHandler waveIn.DataAvailable, Sub(s, e) AddSamples(e.Buffer, e.BytesRecorded)
        waveOut = New WaveOutEvent With {.DeviceNumber = outDev, .DesiredLatency = advancedwaveOutLatency, .NumberOfBuffers = advancedwaveOutBuffers}
        waveOut.Init(GetOutput())
        waveIn.StartRecording()
        waveOut.Play()
    End Sub

    Private Shared Function DeviceIndex(list As List(Of WaveOutOptions), id As String) As Integer
        Dim number As Integer
        If Integer.TryParse(id, number) Then Return number
        Dim device = list?.Find(Function(x) x.FriendlyName = id)
        Return If(device Is Nothing, 0, device.ID)
    End Function

    Public Sub StopDelayUnit()
        StopTZDUnit()
    End Sub

    ''' <summary>
    ''' Not ready first (under the lock the ASIO callback holds), clear its outputs, close devices
    ''' and data ports, dispose the store once. Safe before StartLoad has finished.
    ''' </summary>
    Public Sub StopTZDUnit()
        SyncLock UnitsLock
            _audioReady = False
            ' Raised under the lock the ASIO callback holds, so the clear queue is never changed mid-callback.
            If WaveOutMode = WaveOutputMode.ASIO Then RaiseEvent ClearAsioOutput(asiooutputoffset)
        End SyncLock
        SyncLock _lifeLock
            _loadGeneration += 1
        End SyncLock
        Try
            If waveIn IsNot Nothing Then
                waveIn.StopRecording()
                waveIn.Dispose()
                waveIn = Nothing
            End If
            If waveOut IsNot Nothing Then
                waveOut.Stop()
                waveOut.Dispose()
                waveOut = Nothing
            End If
        Catch ex As Exception
            log?.Error("Delay Unit " & playerid & " device close: " & ex.Message)
        End Try
        Try
            StopDataPorts()
        Catch ex As Exception
            log?.Error("Delay Unit " & playerid & " data ports: " & ex.Message)
        End Try
        Dim db As DelayBuffer2
        SyncLock UnitsLock
            SyncLock _lifeLock
                db = delayBuffer
                delayBuffer = Nothing
            End SyncLock
        End SyncLock
        If db IsNot Nothing Then
            Try
                db.Dispose()
            Catch ex As Exception
                log?.Error("Delay Unit " & playerid & " store close: " & ex.Message)
            End Try
            log?.Info("Delay Unit " & playerid & " stopped")
            RaiseEvent BroadcastMessage(StatusMessage("stopped"))
        End If
    End Sub

    '--- drift servo

    ''' <summary>
    ''' ASIO only, once per callback on the audio thread. Keeps the wall-clock delay on target while
    ''' the driver clock drifts: the distance behind the writer should be DelayTime × measured rate
    ''' (asioSamplePos over the driver's system time; asioDerivedRate only gates).
    ''' When it is off by more than one buffer, the read position moves by whole frames.
    ''' </summary>
    Public Sub UpdateDriftServo()
        If parent Is Nothing OrElse parent._asioout Is Nothing OrElse delayBuffer Is Nothing Then Return
        Dim asio As ccAsioOut = parent._asioout
        Dim rate As Double = asio.asioDerivedRate
        Dim now As DateTime = DateTime.UtcNow
        Dim nominal As Integer = _globalWaveFormat.SampleRate
        ' Hold: no fresh measurement, a rate/clock change in the last 5 s, or a rate no clock drift explains.
        If rate <= 0 OrElse (now - asio.asioLastDerivedAt).TotalSeconds > 5 OrElse
           (now - asio.asioSampleRateChangeUtc).TotalSeconds < 5 OrElse (now - asio.asioClockSourceChangeUtc).TotalSeconds < 5 OrElse
           Math.Abs(rate - nominal) > nominal * 0.01 Then
            _anchorPos = -1
            Return
        End If
        ' The rate that counts is the long-run one (frames per wall second since an anchor): one 1 s
        ' window jitters with the callback timing. Act only after observing at least max(30 s, delay).
        If _anchorPos < 0 OrElse asio.asioSamplePos < _anchorPos OrElse asio.asioSystemTimeNs <= _anchorNs Then
            _anchorPos = asio.asioSamplePos
            _anchorNs = asio.asioSystemTimeNs
            Return
        End If
        Dim elapsed As Double = (asio.asioSystemTimeNs - _anchorNs) / 1000000000.0R
        If elapsed < Math.Max(30, DelayTime.TotalSeconds) Then Return
        rate = (asio.asioSamplePos - _anchorPos) / elapsed
        Dim target As Long = CLng(Math.Round(DelayTime.TotalSeconds * rate))
        Dim correction As Long = target - _appliedFrames
        If Math.Abs(correction) > _bufferFrames Then
            SetDistance(target)
            RaiseEvent BroadcastPllMessage(PllMessage(rate, correction, asio.asioSamplePos))
            If Math.Abs(correction) > nominal Then SendCatchupMail(correction / nominal)
        ElseIf (now - _lastPll).TotalSeconds >= 1 Then
            _lastPll = now
            RaiseEvent BroadcastPllMessage(PllMessage(rate, correction, asio.asioSamplePos))
        End If
    End Sub

    Private Function PllMessage(rate As Double, correction As Long, samplePos As Long) As String
        Return "{""type"":""pll"",""playerid"":" & playerid & ",""rate"":" & rate.ToString("F3", Globalization.CultureInfo.InvariantCulture) &
            ",""correction"":" & correction & ",""samplepos"":" & samplePos & "}"
    End Function

    ''' <summary>
    ''' Mails the unit's EmailGroup about a catch-up over one second; one SmtpClient per message,
    ''' sent off the audio thread. Nothing is sent without a group, addresses or a server.
    ''' </summary>
    Private Sub SendCatchupMail(seconds As Double)
        If mailsettings Is Nothing OrElse mailsettings.Server Is Nothing OrElse mailsettings.emailGroups Is Nothing Then Return
        Dim server = mailsettings.Server
        If String.IsNullOrEmpty(server.server) OrElse String.IsNullOrEmpty(EmailGroup) Then Return
        Dim group = mailsettings.emailGroups.Find(Function(g) g._guid = EmailGroup OrElse g.groupname = EmailGroup)
        If group Is Nothing Then Return
        Dim addresses = group.address.FindAll(Function(x) Not String.IsNullOrWhiteSpace(x))
        If addresses.Count = 0 Then Return
        Dim subject As String = "Delay Unit " & TZDUnitName & " caught up " & seconds.ToString("F3") & " s"
        Dim body As String = "Delay Unit " & TZDUnitName & " (" & playerid & ") moved its read position by " & seconds.ToString("F3") &
            " s at " & DateTime.UtcNow.ToString("u") & " to keep the delay of " & DelayTime.ToString & " against the wall clock."
        Dim t As New Thread(
            Sub()
                Try
                    Dim msg As New MimeMessage()
                    msg.From.Add(MailboxAddress.Parse(If(String.IsNullOrEmpty(server.mailfrom), server.user, server.mailfrom)))
                    For Each addr In addresses
                        msg.To.Add(MailboxAddress.Parse(addr))
                    Next
                    msg.Subject = subject
                    msg.Body = New TextPart("plain") With {.Text = body}
                    Using client As New SmtpClient()
                        Dim port As Integer
                        If Not Integer.TryParse(server.port, port) Then port = 25
                        client.Connect(server.server, port, MailKit.Security.SecureSocketOptions.Auto)
                        If server.auth Then client.Authenticate(server.user, server.pass)
                        client.Send(msg)
                        client.Disconnect(True)
                    End Using
                Catch ex As Exception
                    log?.Error("Delay Unit " & playerid & " catch-up mail: " & ex.Message)
                End Try
            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

End Class
