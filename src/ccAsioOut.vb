Option Compare Text

Imports ccsAsio
Imports NAudio.Wave
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class ccAsioOut

    Public twentyfourshours As TimeSpan = New TimeSpan(1, 0, 0, 0, 0)
    Public _asioout As ccsAsioOutDriver
    Public input As New List(Of WaveOutOptions)
    Public output As New List(Of WaveOutOptions)
    Public _delayunits As List(Of TZDUnit)
    Public _defaultsamplerate As Integer = 48000
    Public AsioClear As Queue(Of AsioClearObject) = Nothing
    Public globalcounter As Integer = 0
    Public firstTime As Boolean = True
    Public minuteinterval As Integer = 10
    ''' <summary>
    ''' This is computed once at construction, so changing minuteinterval later leaves interval at
    ''' 600,000 ms.
    ''' </summary>
    Public interval As Integer = 1000 * 60 * minuteinterval
    Public sampleRateIn As sampleRateInCounter ' for keeping track of sample rate
    Public sampleOutCounter As sampleRateOutCounter
    Public start As DateTime
    Public log As log4net.ILog
    Public _intervalSampleRate As Long
    Dim lastSamplerate As Integer = 48000
    Public _defaultLocations As String = ""
    ' Set by StopPlaying, so the PlaybackStopped handler does not start the driver again; PlayAsio clears it.
    Private _stopRequested As Boolean = False
    ' The attached playback-state handlers, kept so that StopAsio removes these same delegates.
    Private _onStopped As EventHandler(Of StoppedEventArgs)
    Private _onStart, _onPaused As EventHandler

    ' ---- raw Asio-derived position data ----
    ' Updated every audio callback by CaptureAsioTime(). All fields are best-effort
    ' and per-driver reliability varies.

    ''' Latest sample position reported by the ASIO callback (samples since driver start).
    Public asioSamplePos As Long = 0
    ''' Latest system time reported by the ASIO callback (nanoseconds).
    Public asioSystemTimeNs As Long = 0
    ''' Sample rate the driver claims (Hz).
    Public asioReportedRate As Double = 0
    ''' Multiplier applied to the nominal rate; 1.0 = nominal speed.
    Public asioSpeed As Double = 0
    ''' Raw integer flag bits from TAsioTime.flags (kSampleRateChanged=16, etc).
    Public asioFlags As Integer = 0
    ''' Internally-derived sample rate, calculated from successive readings
    ''' of callback positions and times.
    Public asioDerivedRate As Double = 0.0
    ''' When the last successful rate calculation came in.
    Public asioLastDerivedAt As DateTime = DateTime.MinValue
    ''' UTC time of the last observed SampleRateChanged flag transition. 
    Public asioSampleRateChangeUtc As DateTime = DateTime.MinValue
    ''' UTC time of the last observed ClockSourceChanged flag transition.
    Public asioClockSourceChangeUtc As DateTime = DateTime.MinValue

    ' anchor state for the derived-rate calculation. Tracks an ASIO callback
    ' sample position + system time pair captured every ASIO_DERIVED_WINDOW_NS
    ' so the rate is averaged over a reasonably large window.
    Private _asioAnchorPos As Long = 0
    Private _asioAnchorTimeNs As Long = 0
    ' Previous-callback flag mask for transition detection.
    Private _asioPrevFlags As Integer = 0
    ' kSampleRateChanged = 1 << 4 (NAudio.Wave.Asio.AsioTimeInfoFlags.kSampleRateChanged)
    Private Const ASIO_FLAG_SAMPLE_RATE_CHANGED As Integer = 16
    ' kClockSourceChanged = 1 << 5 (NAudio.Wave.Asio.AsioTimeInfoFlags.kClockSourceChanged)
    Private Const ASIO_FLAG_CLOCK_SOURCE_CHANGED As Integer = 32
    ' Derived-rate averaging window (~1s).
    Private Const ASIO_DERIVED_WINDOW_NS As Long = 1000000000

    Public Sub New(ByRef delayunits As List(Of TZDUnit), ByRef AsioClear As Queue(Of AsioClearObject), ByVal log As log4net.ILog, Optional ByVal filestorage As String = "", Optional ByVal asioDriver As String = "")
        Try
            '------- get valid asio driver -------
            Dim driverExists As Boolean = False
            Dim storedRates As List(Of sampleRateRecord)
            Me.log = log
            log.Info("Load Asio Driver")
            Me.AsioClear = AsioClear
            _delayunits = delayunits
            _asioout = New ccsAsioOutDriver
            Dim drivernames() As String = ccsAsioOutDriver.GetDriverNames()
            log.Info("Found Asio Drivers")
            For i As Integer = 0 To drivernames.Count - 1
                ' With Option Compare Text this name match ignores case.
                If drivernames(i) = asioDriver Then
                    driverExists = True
                End If
                log.Info(drivernames(i))
            Next
            ' The enumerating instance is disposed before the chosen driver is opened.
            _asioout.Dispose()
            _asioout = Nothing
            If (driverExists) Then
                log.Info("Loading Asio Driver " + asioDriver)
                _asioout = New ccsAsioOutDriver(asioDriver)
            Else
                ' When the configured name is not listed, the first driver is used. With no
                ' drivers at all, drivernames(0) throws, the catch below logs it, and _asioout
                ' stays Nothing.
                log.Info("Loading Asio Driver " + drivernames(0))
                _asioout = New ccsAsioOutDriver(drivernames(0))
            End If

            LoadIO()

            storedRates = LoadSampleRateData(filestorage)

            sampleRateIn = New sampleRateInCounter(NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(48000, 2), log, storedRates, True)
            _asioout.ChannelOffset = 0
            _asioout.InputChannelOffset = 0
            _asioout.InitRecordAndPlayback(Nothing, 2, _defaultsamplerate)
            AddHandler _asioout.AudioAvailable, AddressOf AsioDataAvailable
            ' A PlaybackStopped that StopPlaying did not ask for restarts playback while at least
            ' one delay unit exists. With an empty unit list the driver stays stopped.
            _onStopped = Sub(sender, e)
                             UpdateAsioPlayBackState(PlaybackState.Stopped)
                             If _delayunits.Count > 0 AndAlso Not _stopRequested Then _asioout.Play()
                         End Sub
            AddHandler _asioout.PlaybackStopped, _onStopped
            _onStart = Sub(sender, e)
                           UpdateAsioPlayBackState(PlaybackState.Playing)
                       End Sub
            AddHandler _asioout.PlaybackStart, _onStart
            _onPaused = Sub(sender, e)
                            UpdateAsioPlayBackState(PlaybackState.Paused)
                        End Sub
            AddHandler _asioout.PlaybackPaused, _onPaused

            ' 48 samples per ms at 48 kHz. With a 10-minute interval this is 600,000 × 48 =
            ' 28,800,000 samples.
            _intervalSampleRate = interval * 48

            ' The handlers are attached before Play, so the first callback is already handled.
            _asioout.Play()
        Catch ex As Exception
            log.Error(ex.ToString)
        End Try
    End Sub

    Public Function LoadSampleRateData(filestorage As String) As List(Of sampleRateRecord)
        Dim sampleRates As New List(Of sampleRateRecord)
        If IO.File.Exists(filestorage & "\samplerate.bin") Then
            sampleRates = Helpers.ReadFromBinaryFile(Of List(Of sampleRateRecord))(filestorage & "\samplerate.bin")
            ' Only records less than one day old are kept. A missing file returns Nothing rather
            ' than an empty list, and that Nothing is passed on to sampleRateInCounter.
            Return sampleRates.FindAll(Function(x) DateTime.UtcNow.Subtract(x.recordedTimeUTC).TotalDays < 1)
        End If
        Return Nothing
    End Function

    Public Sub StopPlaying()
        If _asioout IsNot Nothing Then
            _stopRequested = True
            _asioout.Stop()
        End If
    End Sub

    Public Sub PlayAsio()
        If _asioout IsNot Nothing Then
            _stopRequested = False
            _asioout.Play()
        End If
    End Sub

    Public Sub StopAsio()
        RemoveHandler _asioout.AudioAvailable, AddressOf AsioDataAvailable
        RemoveHandler _asioout.PlaybackStopped, _onStopped
        RemoveHandler _asioout.PlaybackStart, _onStart
        RemoveHandler _asioout.PlaybackPaused, _onPaused
        _asioout.Stop()
        _asioout.Dispose()
    End Sub

    Public Sub UpdateAsioPlayBackState(state As PlaybackState)
        If _delayunits IsNot Nothing Then
            For i As Integer = 0 To _delayunits.Count - 1
                _delayunits(i).asioplaystate = state
            Next
        End If
    End Sub

    Public Property GetInputs()
        Get
            ' This sorts the shared list in place. LoadDelayUnits hands this same list to each
            ' unit, so units see the sorted order while ID still holds the driver channel index.
            input.Sort(Function(x, y) x.FriendlyName.CompareTo(y.FriendlyName))
            Return input
        End Get
        Set(value)

        End Set
    End Property

    Public Property GetOutputs()
        Get
            output.Sort(Function(x, y) x.FriendlyName.CompareTo(y.FriendlyName))
            Return output
        End Get
        Set(value)

        End Set
    End Property


    ''' Capture the latest TAsioTime snapshot and update the public asio* mirror fields.
    ''' Runs on the Asio callback thread every few ms. Keeps the work cheap - no logging,
    ''' no allocations, just a handful of property reads and one anchor-based rate derivation.
    Private Sub CaptureAsioTime(e As ccsAsio.AsioEventArgs)
        Dim timeInfo As NAudio.Wave.Asio.AsioTimeInfo = e.AsioTime.timeInfo

        ' SamplePosition and SystemTime are split into hi/lo UInt32 halves.
        ' Combine into signed Long so positions can be subtracted.
        Dim samplePos As Long = (CType(timeInfo.samplePosition.hi, Long) << 32) Or timeInfo.samplePosition.lo
        Dim sysTimeNs As Long = (CType(timeInfo.systemTime.hi, Long) << 32) Or timeInfo.systemTime.lo

        asioSamplePos = samplePos
        asioSystemTimeNs = sysTimeNs
        asioReportedRate = timeInfo.sampleRate
        asioSpeed = timeInfo.speed
        asioFlags = timeInfo.flags

        ' Capture transition timestamps for SampleRateChanged (bit 4) and
        ' ClockSourceChanged (bit 5). The service compares against UtcNow.
        If (asioFlags And ASIO_FLAG_SAMPLE_RATE_CHANGED) <> 0 AndAlso (_asioPrevFlags And ASIO_FLAG_SAMPLE_RATE_CHANGED) = 0 Then
            asioSampleRateChangeUtc = DateTime.UtcNow
        End If
        If (asioFlags And ASIO_FLAG_CLOCK_SOURCE_CHANGED) <> 0 AndAlso (_asioPrevFlags And ASIO_FLAG_CLOCK_SOURCE_CHANGED) = 0 Then
            asioClockSourceChangeUtc = DateTime.UtcNow
        End If
        ' This must follow both edge checks; updating it earlier would hide every transition.
        _asioPrevFlags = asioFlags

        ' Derive an internal rate from an anchor pair, averaged over ~1s windows
        ' to absorb per-callback timestamp jitter.
        '
        ' Re-anchor without publishing a value when there is no anchor yet, or when
        ' the system time or the sample position went backwards (e.g. after a
        ' stream reset or clock source switch), and let the window rebuild from there.
        If _asioAnchorTimeNs = 0 OrElse sysTimeNs < _asioAnchorTimeNs OrElse samplePos < _asioAnchorPos Then
            ' Reset the anchor without publishing a derived value
            _asioAnchorTimeNs = sysTimeNs
            _asioAnchorPos = samplePos
            Return
        End If

        ' A value is published only once at least 1 s has passed since the anchor, so each window
        ' spans between 1 s and 1 s plus one callback. The anchor then moves here, so windows
        ' never overlap.
        If (sysTimeNs - _asioAnchorTimeNs) >= ASIO_DERIVED_WINDOW_NS Then
            Dim posDelta As Long = samplePos - _asioAnchorPos
            Dim sysDelta As Long = sysTimeNs - _asioAnchorTimeNs
            If sysDelta > 0 Then
                ' This is samples per second over the window. For example, 48100 samples over
                ' 1,002,000,000 ns gives about 48004.0 Hz.
                asioDerivedRate = CDbl(posDelta) * 1000000000.0R / CDbl(sysDelta)
                asioLastDerivedAt = DateTime.UtcNow
            End If
            _asioAnchorTimeNs = sysTimeNs
            _asioAnchorPos = samplePos
        End If
    End Sub

    Public Sub AsioDataAvailable(ByVal sender As Object, ByVal e As ccsAsio.AsioEventArgs)
        ' CaptureAsioTime and all delay-unit I/O run inside this lock. Any code that adds or
        ' removes units must lock the same list object.
        SyncLock _delayunits
            CaptureAsioTime(e)
            sampleRateIn.addSamples(e.SamplesPerBuffer, 0)

            For i As Integer = 0 To _delayunits.Count - 1
                ' Units that are not ready get no input and have nothing written to their output
                ' channels on this callback.
                If _delayunits(i)._audioReady Then
                    ' Drift estimator runs on the audio thread, once per callback.
                    _delayunits(i).UpdateDriftServo()

                    ' Convert the float audio to a byte view for AddSamples.
                    Dim floatBuffer(e.SamplesPerBuffer * 2 - 1) As Single
                    e.GetAsInterleavedSamples(floatBuffer, _delayunits(i).asioinputoffset, 2)
                    Dim byteBuffer(e.SamplesPerBuffer * 2 * 4 - 1) As Byte
                    Buffer.BlockCopy(floatBuffer, 0, byteBuffer, 0, e.SamplesPerBuffer * 2 * 4)
                    _delayunits(i).AddSamples(byteBuffer, byteBuffer.Count)
                    _asioout.outputBufferStream(_delayunits(i).GetOutput(), e.OutputBuffers, _delayunits(i).asiooutputoffset)
                End If
            Next

            'need to clear silence tracking buffers
            For i As Integer = 0 To AsioClear.Count - 1
                Dim silence As Single() = New Single(e.SamplesPerBuffer - 1) {}
                Dim clearRequest As AsioClearObject = AsioClear.Dequeue()
                ' Silence is written as 32-bit floats to the pair at index and index + 1 of the request,
                ' one Single per sample.
                System.Runtime.InteropServices.Marshal.Copy(silence, 0, e.OutputBuffers(clearRequest.index), silence.Length)
                System.Runtime.InteropServices.Marshal.Copy(silence, 0, e.OutputBuffers(clearRequest.index + 1), silence.Length)
                ' An entry stays queued until it reports expired, so its channel pair is zeroed on
                ' every callback until then.
                If Not clearRequest.expired Then
                    clearRequest.IncrementCount()
                    AsioClear.Enqueue(clearRequest)
                End If
            Next
        End SyncLock
    End Sub

    Public Sub LoadIO()
        ' ID is the driver channel index, assigned in driver order before any sort.
        For i As Integer = 0 To _asioout.DriverInputChannelCount - 1
            input.Add(New WaveOutOptions With {.ID = i, .FriendlyName = _asioout.AsioInputChannelName(i)})
        Next
        For o As Integer = 0 To _asioout.DriverOutputChannelCount - 1
            output.Add(New WaveOutOptions With {.ID = o, .FriendlyName = _asioout.AsioOutputChannelName(o)})
        Next
    End Sub

    Public Sub LoadDelayUnits()
        Try
            Dim units As List(Of TZDUnit) = _delayunits
            For u As Integer = 0 To units.Count - 1
                units(u).asioplaystate = _asioout.PlaybackState
                units(u).asioinputs = input
                units(u).asiooutputs = output
                ' If several channels share the unit's name, the last match wins. If none match,
                ' the offset keeps its previous value.
                For i As Integer = 0 To _asioout.DriverInputChannelCount - 1
                    If _asioout.AsioInputChannelName(i) = units(u)._waveinDeviceString Then
                        units(u).asioinputoffset = i
                    End If
                Next
                For o As Integer = 0 To _asioout.DriverOutputChannelCount - 1
                    If _asioout.AsioOutputChannelName(o) = units(u)._waveoutDeviceString Then
                        units(u).asiooutputoffset = o
                    End If
                Next
            Next
        Catch ex As Exception
            log.Error(ex.ToString)
        End Try
    End Sub

End Class

''' <summary>
''' This holds two buffers, ping and pong. Writes and reads without an explicit side go to the
''' active one, and ToggleBuffer swaps the roles.
''' </summary>
Public Class readPingPongProviders
    Implements IWaveProvider

    Public Event bufferFull()

    Public circularBufferPing, circularBufferPong As ccsBufferProvider
    Public Enum bufferType
        PING
        PONG
    End Enum

    Private _waveFormat As WaveFormat
    Private _activeBuffer As bufferType
    Private _ReadFully As Boolean
    Public pingisEmpty As Boolean = True
    Public pongisEmpty As Boolean = True


    Public Property ReadFully() As Boolean
        Get
            Return _ReadFully
        End Get
        Set(ByVal value As Boolean)
            _ReadFully = value
        End Set
    End Property


    Public Sub New(ByVal waveFormat As WaveFormat, bufferlength As TimeSpan)
        _waveFormat = waveFormat
        ReadFully = True
        circularBufferPing = New ccsBufferProvider(waveFormat) With {.BufferDuration = bufferlength}
        circularBufferPong = New ccsBufferProvider(waveFormat) With {.BufferDuration = bufferlength}
    End Sub


    Public Property ActiveBuffer() As bufferType
        Get
            Return _activeBuffer
        End Get
        Set(ByVal value As bufferType)
            _activeBuffer = value
        End Set
    End Property


    Public Sub ToggleBuffer()
        If Me.ActiveBuffer = bufferType.PING Then
            Me.ActiveBuffer = bufferType.PONG
        Else
            Me.ActiveBuffer = bufferType.PING
        End If

    End Sub

    ''' <summary>
    ''' This is the total across both buffers, not the active one.
    ''' </summary>
    Public ReadOnly Property BufferLength() As Integer
        Get
            Return circularBufferPing.BufferLength + circularBufferPong.BufferLength
        End Get
    End Property


    ''' <summary>
    ''' The getter returns the sum and the setter gives each buffer the full value, so setting 2 s
    ''' reads back as 4 s.
    ''' </summary>
    Public Property BufferDuration() As TimeSpan
        Get
            Return circularBufferPing.BufferDuration + circularBufferPong.BufferDuration
        End Get

        Set(ByVal value As TimeSpan)
            circularBufferPing.BufferDuration = value
            circularBufferPong.BufferDuration = value
        End Set
    End Property


    Private _DiscardOnBufferOverflow As Boolean

    Public Property DiscardOnBufferOverflow() As Boolean
        Get
            Return _DiscardOnBufferOverflow
        End Get
        Set(ByVal value As Boolean)
            _DiscardOnBufferOverflow = value
        End Set
    End Property


    Public ReadOnly Property BufferedBytes() As Integer
        Get
            Return circularBufferPing.BufferedBytes + circularBufferPong.BufferedBytes
        End Get
    End Property


    Public ReadOnly Property BufferedBytesActive() As Integer
        Get
            If Me.ActiveBuffer = bufferType.PING Then
                Return circularBufferPing.BufferedBytes
            Else
                Return circularBufferPong.BufferedBytes
            End If
        End Get
    End Property


    Public ReadOnly Property BufferedBytesInactive() As Integer
        Get
            If Me.ActiveBuffer = bufferType.PING Then
                Return circularBufferPong.BufferedBytes
            Else
                Return circularBufferPing.BufferedBytes
            End If
        End Get
    End Property


    ''' <summary>
    ''' Only the active buffer counts here, unlike BufferedBytes, which sums both.
    ''' </summary>
    Public ReadOnly Property BufferedDuration() As TimeSpan
        Get
            If Me.ActiveBuffer = bufferType.PING Then
                Return circularBufferPing.BufferedDuration
            Else
                Return circularBufferPong.BufferedDuration
            End If
        End Get
    End Property

    Public ReadOnly Property isEmpty() As Boolean
        Get
            If Me.ActiveBuffer = bufferType.PING Then
                Return pingisEmpty
            Else
                Return pongisEmpty
            End If
        End Get

    End Property

    Public ReadOnly Property WaveFormat() As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return _waveFormat
        End Get
    End Property


    ''' <summary>
    ''' The active side is marked non-empty even if nothing was stored. On a short write the rest
    ''' goes to the inactive side. The result is True for -1 or a short write, and False only when
    ''' all count bytes went into the active side.
    ''' </summary>
    Public Function AddSamples(ByVal buffer() As Byte, ByVal offset As Integer, _
    ByVal count As Integer) As Boolean

        Dim added As Integer = 0
        If Me.ActiveBuffer = bufferType.PING Then
            added = circularBufferPing.AddSamples(buffer, offset, count)
            pingisEmpty = False
        Else
            added = circularBufferPong.AddSamples(buffer, offset, count)
            pongisEmpty = False
        End If

        If added = -1 Then
            Return True
        ElseIf (added <> count) Then
            AddSamplesInactive(buffer, offset + added, count - added)
            Return True
        End If

        Return False

    End Function

    Public Function AddSamplesActive(ByVal buffer() As Byte, ByVal offset As Integer, _
    ByVal count As Integer) As Boolean

        Dim added As Integer = 0
        If Me.ActiveBuffer = bufferType.PING Then
            added = circularBufferPing.AddSamples(buffer, offset, count)
            ' A -1 from the provider counts as stored data and makes the call return True. Any
            ' other result returns False, whatever was stored.
            If added = -1 Or added > 0 Then
                pingisEmpty = False
            End If
        Else
            added = circularBufferPong.AddSamples(buffer, offset, count)
            If added = -1 Or added > 0 Then
                pongisEmpty = False
            End If

        End If

        If added = -1 Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function AddSamplesInactive(ByVal buffer() As Byte, ByVal offset As Integer, _
    ByVal count As Integer) As Boolean

        Dim added As Integer = 0
        ' When pong is active, the inactive target is ping, and the reverse.
        If Me.ActiveBuffer = bufferType.PONG Then
            added = circularBufferPing.AddSamples(buffer, offset, count)
            If added = -1 Or added > 0 Then
                pingisEmpty = False
            End If
        Else
            added = circularBufferPong.AddSamples(buffer, offset, count)
            If added = -1 Or added > 0 Then
                pongisEmpty = False
            End If

        End If

        If added = -1 Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, _
    ByVal count As Integer) As Integer Implements IWaveProvider.Read

        Dim bytesRead As Integer = 0

        If Me.ActiveBuffer = bufferType.PING Then
            bytesRead = circularBufferPing.Read(buffer, offset, count)
            ' The empty flags are set only here and in ClearBuffer. ReadActive, ReadInActive and
            ' the per-side clears leave them unchanged.
            If circularBufferPing.BufferedBytes < 1 Then
                pingisEmpty = True
            End If
        Else
            bytesRead = circularBufferPong.Read(buffer, offset, count)
            If circularBufferPong.BufferedBytes < 1 Then
                pongisEmpty = True
            End If
        End If

        ' A short read continues from the other half, so no silence is inserted at the switch.
        If bytesRead < count Then bytesRead += ReadInActive(buffer, offset + bytesRead, count - bytesRead)

        ' The tail is zero-filled and the full count is reported, so the reader never sees a short
        ' read. For example, count=1024 with 300 bytes read clears bytes 300 to 1023 and returns
        ' 1024.
        If Me.ReadFully AndAlso bytesRead < count Then
            Array.Clear(buffer, offset + bytesRead, count - bytesRead)
            bytesRead = count
        End If

        Return bytesRead

    End Function


    Public Function ReadInActive(ByVal buffer() As Byte, ByVal offset As Integer, _
    ByVal count As Integer) As Integer

        Dim read As Integer = 0

        If Me.ActiveBuffer = bufferType.PING Then
            read = circularBufferPong.Read(buffer, offset, count)
        Else
            read = circularBufferPing.Read(buffer, offset, count)
        End If

        Return read

    End Function

    Public Function ReadActive(ByVal buffer() As Byte, ByVal offset As Integer, _
    ByVal count As Integer) As Integer

        Dim read As Integer = 0

        If Me.ActiveBuffer = bufferType.PING Then
            read = circularBufferPing.Read(buffer, offset, count)

        Else
            read = circularBufferPong.Read(buffer, offset, count)

        End If

        Return read

    End Function

    Public Sub ClearInactiveBuffer()
        If Me.ActiveBuffer = bufferType.PING Then
            circularBufferPong.ClearBuffer()
        Else
            circularBufferPing.ClearBuffer()
        End If

    End Sub

    Public Sub ClearActiveBuffer()
        If Me.ActiveBuffer = bufferType.PING Then
            circularBufferPing.ClearBuffer()
        Else
            circularBufferPong.ClearBuffer()
        End If

    End Sub

    Public Sub ClearBuffer()
        circularBufferPong.ClearBuffer()
        circularBufferPing.ClearBuffer()
        pongisEmpty = True
        pingisEmpty = True
    End Sub

End Class
