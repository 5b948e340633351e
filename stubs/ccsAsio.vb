' Stand-in for the ccsAsio library (ccsAsioOutDriver, AsioEventArgs): the ASIO audio device. This is a plain
' stand-in, not a driver. It offers one driver with a fixed set of channels and a clock thread that raises
' AudioAvailable once per buffer at the real sample rate.
' Environment:
'   TZD_ASIO_CHANNELS  input and output channel count (default 8): "Input 1".., "Output 1"..
'   TZD_ASIO_BUFFER    frames per buffer (default 480)
'   TZD_ASIO_SPEED     clock speed factor (default 1)
'   TZD_ASIO_IN        WAV file fed to the inputs, looped (input c takes file channel c mod channels)
'   TZD_ASIO_SIGNAL    without TZD_ASIO_IN: "burst" (default, 50 ms of 1 kHz each second) or "ramp"
'                      ((n mod 2^23) / 2^23 for frame n)
'   TZD_ASIO_OUT       WAV file (IEEE float, all output channels) that the outputs are appended to

Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Threading
Imports NAudio.Wave
Imports NAudio.Wave.Asio

Namespace ccsAsio

    Public Structure AsioTime
        Public timeInfo As AsioTimeInfo
    End Structure

    Public Class AsioEventArgs
        Inherits EventArgs

        Private ReadOnly _inputs As Single()()

        Public Sub New(inputs As Single()(), outputBuffers As IntPtr(), samplesPerBuffer As Integer, time As AsioTime)
            _inputs = inputs
            Me.OutputBuffers = outputBuffers
            Me.SamplesPerBuffer = samplesPerBuffer
            Me.AsioTime = time
        End Sub

        Public ReadOnly Property AsioTime As AsioTime
        Public ReadOnly Property SamplesPerBuffer As Integer
        ''' <summary>One unmanaged float32 buffer of SamplesPerBuffer per output channel.</summary>
        Public ReadOnly Property OutputBuffers As IntPtr()

        ''' <summary>Copies input channels [channelOffset, channelOffset + channels) interleaved into samples;
        ''' channels the device lacks read as silence. Returns the number of samples written.</summary>
        Public Function GetAsInterleavedSamples(samples As Single(), channelOffset As Integer, channels As Integer) As Integer
            Dim frames As Integer = Math.Min(SamplesPerBuffer, samples.Length \ channels)
            For c As Integer = 0 To channels - 1
                Dim ch As Integer = channelOffset + c
                Dim src As Single() = If(ch >= 0 AndAlso ch < _inputs.Length, _inputs(ch), Nothing)
                For i As Integer = 0 To frames - 1
                    samples(i * channels + c) = If(src Is Nothing, 0.0F, src(i))
                Next
            Next
            Return frames * channels
        End Function
    End Class

    Public Class ccsAsioOutDriver
        Implements IDisposable

        Private Const StandInName As String = "TZD Stand-in ASIO"

        Public Event AudioAvailable As EventHandler(Of AsioEventArgs)
        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs)
        Public Event PlaybackStart As EventHandler
        Public Event PlaybackPaused As EventHandler

        Public Property ChannelOffset As Integer
        Public Property InputChannelOffset As Integer

        Private ReadOnly _lock As New Object
        Private ReadOnly _channels As Integer
        Private ReadOnly _frames As Integer
        Private ReadOnly _speed As Double
        Private _rate As Integer = 48000
        Private _state As PlaybackState = PlaybackState.Stopped
        Private _initialised As Boolean
        Private _disposed As Boolean
        Private _generation As Integer
        Private _thread As Thread
        Private _samplePos As Long
        Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()

        Private _inputs As Single()()
        Private _outputs As IntPtr()
        Private _outFrame As Single()
        Private _inReader As WaveFileReader
        Private _inSamples As ISampleProvider
        Private _inFrame As Single()
        Private _ramp As Boolean
        Private _outWriter As WaveFileWriter
        Private _lastFlush As Long

        Public Sub New()
            Me.New(StandInName)
        End Sub

        ''' <summary>
        ''' driverName is ignored in this stub, which opens no driver and takes its channel count
        ''' and buffer size from the environment, whereas an ASIO driver class given a name loads
        ''' that installed driver and takes both from it.
        ''' </summary>
        Public Sub New(driverName As String)
            _channels = EnvInt("TZD_ASIO_CHANNELS", 8)
            _frames = EnvInt("TZD_ASIO_BUFFER", 480)
            Dim speed As Double
            _speed = If(Double.TryParse(Environment.GetEnvironmentVariable("TZD_ASIO_SPEED"), Globalization.NumberStyles.Float,
                                        Globalization.CultureInfo.InvariantCulture, speed) AndAlso speed > 0, speed, 1.0)
        End Sub

        Private Shared Function EnvInt(name As String, def As Integer) As Integer
            Dim v As Integer
            If Integer.TryParse(Environment.GetEnvironmentVariable(name), v) AndAlso v > 0 Then Return v
            Return def
        End Function

        ''' <summary>
        ''' This stub always gives its one fixed name, whatever is installed, while an ASIO library
        ''' lists the drivers installed on the machine.
        ''' </summary>
        Public Shared Function GetDriverNames() As String()
            Return New String() {StandInName}
        End Function

        ''' <summary>
        ''' In this stub the input and output counts are both _channels from the environment, unlike
        ''' an ASIO driver, which reports the channel counts of the opened device.
        ''' </summary>
        Public ReadOnly Property DriverInputChannelCount As Integer
            Get
                Return _channels
            End Get
        End Property

        Public ReadOnly Property DriverOutputChannelCount As Integer
            Get
                Return _channels
            End Get
        End Property

        ''' <summary>
        ''' Names here are built from the index alone, while an ASIO driver reports the names that
        ''' the device gives its channels.
        ''' </summary>
        Public Function AsioInputChannelName(channel As Integer) As String
            Return "Input " & (channel + 1)
        End Function

        Public Function AsioOutputChannelName(channel As Integer) As String
            Return "Output " & (channel + 1)
        End Function

        Public ReadOnly Property PlaybackState As PlaybackState
            Get
                Return _state
            End Get
        End Property

        ''' <summary>Sets the rate and opens the buffers and the WAV files. The source is not used: outputs are
        ''' filled by the AudioAvailable handler.</summary>
        Public Sub InitRecordAndPlayback(source As IWaveProvider, recordChannels As Integer, sampleRate As Integer)
            SyncLock _lock
                If _disposed OrElse _initialised Then Return
                If sampleRate > 0 Then _rate = sampleRate
                ReDim _inputs(_channels - 1)
                ReDim _outputs(_channels - 1)
                For c As Integer = 0 To _channels - 1
                    _inputs(c) = New Single(_frames - 1) {}
                    _outputs(c) = Marshal.AllocHGlobal(_frames * 4)
                Next
                ReDim _outFrame(_frames * _channels - 1)
                Dim inFile As String = Environment.GetEnvironmentVariable("TZD_ASIO_IN")
                If Not String.IsNullOrEmpty(inFile) Then
                    Try
                        _inReader = New WaveFileReader(inFile)
                        _inSamples = _inReader.ToSampleProvider()
                        ReDim _inFrame(_frames * _inSamples.WaveFormat.Channels - 1)
                    Catch ex As Exception
                        Console.Error.WriteLine("ASIO stand-in: cannot read TZD_ASIO_IN " & inFile & ": " & ex.Message)
                        _inReader = Nothing
                        _inSamples = Nothing
                    End Try
                End If
                _ramp = String.Equals(Environment.GetEnvironmentVariable("TZD_ASIO_SIGNAL"), "ramp", StringComparison.OrdinalIgnoreCase)
                Dim outFile As String = Environment.GetEnvironmentVariable("TZD_ASIO_OUT")
                If Not String.IsNullOrEmpty(outFile) Then
                    Try
                        _outWriter = New WaveFileWriter(outFile, WaveFormat.CreateIeeeFloatWaveFormat(_rate, _channels))
                    Catch ex As Exception
                        Console.Error.WriteLine("ASIO stand-in: cannot write TZD_ASIO_OUT " & outFile & ": " & ex.Message)
                    End Try
                End If
                _initialised = True
            End SyncLock
        End Sub

        Public Sub Play()
            SyncLock _lock
                If _disposed OrElse _state = PlaybackState.Playing Then Return
            End SyncLock
            If Not _initialised Then InitRecordAndPlayback(Nothing, 2, _rate)
            SyncLock _lock
                If _disposed OrElse _state = PlaybackState.Playing Then Return
                _state = PlaybackState.Playing
                _generation += 1
                _thread = New Thread(AddressOf ClockLoop) With {.IsBackground = True, .Name = "ASIO stand-in clock"}
                _thread.Start(_generation)
            End SyncLock
            RaiseEvent PlaybackStart(Me, EventArgs.Empty)
        End Sub

        Public Sub [Stop]()
            SyncLock _lock
                If _state = PlaybackState.Stopped Then Return
                _state = PlaybackState.Stopped
                _generation += 1
            End SyncLock
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs())
        End Sub

        Private Sub ClockLoop(state As Object)
            Dim gen As Integer = CInt(state)
            Dim period As Double = _frames / (_rate * _speed)
            Dim start As Double = _clock.Elapsed.TotalSeconds
            Dim n As Long = 0
            Do
                Dim wait As Double = start + n * period - _clock.Elapsed.TotalSeconds
                If wait > 0 Then
                    Thread.Sleep(Math.Max(1, CInt(Math.Floor(wait * 1000))))
                    Continue Do
                ElseIf wait < -1 Then
                    ' More than a second behind (handler stalled): pick up from now.
                    start = _clock.Elapsed.TotalSeconds
                    n = 0
                End If
                If gen <> _generation OrElse _disposed Then Exit Do
                Try
                    OneBuffer(gen)
                Catch ex As Exception
                    Console.Error.WriteLine("ASIO stand-in: " & ex.ToString())
                End Try
                n += 1
            Loop
            If _disposed Then Cleanup()
        End Sub

        Private Sub OneBuffer(gen As Integer)
            Dim e As AsioEventArgs
            SyncLock _lock
                If gen <> _generation OrElse _disposed Then Return
                FillInputs()
                Dim zero As Single() = New Single(_frames - 1) {}
                For c As Integer = 0 To _channels - 1
                    Marshal.Copy(zero, 0, _outputs(c), _frames)
                Next
                Dim t As New AsioTime
                t.timeInfo.samplePosition = To64(_samplePos)
                t.timeInfo.systemTime = To64(CLng(_clock.ElapsedTicks * (1000000000.0R / Stopwatch.Frequency)))
                t.timeInfo.sampleRate = _rate
                t.timeInfo.speed = 1.0
                t.timeInfo.flags = 15
                e = New AsioEventArgs(_inputs, _outputs, _frames, t)
            End SyncLock

            Try
                RaiseEvent AudioAvailable(Me, e)
            Catch ex As Exception
                Console.Error.WriteLine("ASIO stand-in: AudioAvailable handler: " & ex.ToString())
            End Try

            SyncLock _lock
                _samplePos += _frames
                If _outWriter Is Nothing OrElse _disposed Then Return
                Dim channelSamples As Single() = New Single(_frames - 1) {}
                For c As Integer = 0 To _channels - 1
                    Marshal.Copy(_outputs(c), channelSamples, 0, _frames)
                    For i As Integer = 0 To _frames - 1
                        _outFrame(i * _channels + c) = channelSamples(i)
                    Next
                Next
                _outWriter.WriteSamples(_outFrame, 0, _outFrame.Length)
                If _clock.ElapsedMilliseconds - _lastFlush >= 1000 Then
                    _outWriter.Flush()
                    _lastFlush = _clock.ElapsedMilliseconds
                End If
            End SyncLock
        End Sub

        Private Shared Function To64(v As Long) As Asio64Bit
            Return New Asio64Bit With {.hi = CUInt((v >> 32) And &HFFFFFFFFL), .lo = CUInt(v And &HFFFFFFFFL)}
        End Function

        Private Sub FillInputs()
            If _inSamples IsNot Nothing Then
                Dim fileCh As Integer = _inSamples.WaveFormat.Channels
                Dim got As Integer = 0
                Dim rewound As Boolean = False
                While got < _inFrame.Length
                    Dim r As Integer = _inSamples.Read(_inFrame, got, _inFrame.Length - got)
                    If r <= 0 Then
                        If rewound Then Exit While ' empty file
                        _inReader.Position = 0
                        rewound = True
                    Else
                        got += r
                        rewound = False
                    End If
                End While
                If got < _inFrame.Length Then Array.Clear(_inFrame, got, _inFrame.Length - got)
                For c As Integer = 0 To _channels - 1
                    Dim fc As Integer = c Mod fileCh
                    For i As Integer = 0 To _frames - 1
                        _inputs(c)(i) = _inFrame(i * fileCh + fc)
                    Next
                Next
                Return
            End If
            Dim first As Single() = _inputs(0)
            For i As Integer = 0 To _frames - 1
                Dim n As Long = _samplePos + i
                If _ramp Then
                    first(i) = CSng((n Mod 8388608L) / 8388608.0R)
                ElseIf (n Mod _rate) < _rate \ 20 Then
                    first(i) = CSng(0.5 * Math.Sin(2 * Math.PI * 1000.0 * n / _rate))
                Else
                    first(i) = 0.0F
                End If
            Next
            For c As Integer = 1 To _channels - 1
                Array.Copy(first, _inputs(c), _frames)
            Next
        End Sub

        ''' <summary>Reads one buffer of interleaved float stereo from source and puts it into the output
        ''' buffers channelOffset and channelOffset + 1.</summary>
        Public Sub outputBufferStream(source As IWaveProvider, outputBuffers As IntPtr(), channelOffset As Integer)
            If source Is Nothing OrElse outputBuffers Is Nothing Then Return
            Dim bytes As Byte() = New Byte(_frames * 8 - 1) {}
            Dim read As Integer = source.Read(bytes, 0, bytes.Length)
            If read <= 0 Then Return
            Dim floats As Single() = New Single(_frames * 2 - 1) {}
            Buffer.BlockCopy(bytes, 0, floats, 0, bytes.Length)
            Dim channelSamples As Single() = New Single(_frames - 1) {}
            For c As Integer = 0 To 1
                Dim ch As Integer = channelOffset + c
                If ch < 0 OrElse ch >= outputBuffers.Length Then Continue For
                For i As Integer = 0 To _frames - 1
                    channelSamples(i) = floats(i * 2 + c)
                Next
                Marshal.Copy(channelSamples, 0, outputBuffers(ch), _frames)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dim t As Thread
            SyncLock _lock
                If _disposed Then Return
                _disposed = True
                _state = PlaybackState.Stopped
                _generation += 1
                t = _thread
            End SyncLock
            If t Is Nothing OrElse Not t.IsAlive Then
                Cleanup()
            ElseIf t IsNot Thread.CurrentThread AndAlso t.Join(2000) Then
                Cleanup()
            End If
            ' Otherwise the clock thread cleans up as it ends.
        End Sub

        Private Sub Cleanup()
            SyncLock _lock
                If _outWriter IsNot Nothing Then
                    _outWriter.Dispose()
                    _outWriter = Nothing
                End If
                If _inReader IsNot Nothing Then
                    _inReader.Dispose()
                    _inReader = Nothing
                    _inSamples = Nothing
                End If
                If _outputs IsNot Nothing Then
                    For Each p As IntPtr In _outputs
                        Marshal.FreeHGlobal(p)
                    Next
                    _outputs = Nothing
                End If
            End SyncLock
        End Sub
    End Class

End Namespace
