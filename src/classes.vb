' Defines data holders for encoder entries, certificate details and grace-period state, plus a
' write-only Stream that turns 16-bit PCM or 32-bit float audio into MP3 and copies the bytes to
' registered streams. Captured audio enters webencoder through AddSamples into a bounded
' BufferedWaveProvider. A 10 ms timer, started by the constructor, pulls one tick of audio out and
' passes it to Write. Write gathers bytes into a roughly one-second input buffer and calls Encode
' each time it fills; Encode runs LAME and writes the output to every stream in encodelist. Flush
' encodes any partial buffer and drains LAME, and Dispose stops the timer before releasing LAME.
Imports System.Threading
Imports System.Data.OleDb
Imports System.ServiceProcess
Imports System.Text
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports log4net
Imports LameDLLWrap
Imports NAudio
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports Microsoft.Win32

''' <summary>
''' Pairs a LameMP3FileWriter with a guid and a live/post stream type; the constructor leaves client
''' unset.
''' </summary>
Public Class EncoderLameClass

    Enum StreamType As Integer
        LIVE = 0
        POST = 1
    End Enum

    Public lame As LameMP3FileWriter
    Public guid As String
    Public client As String
    Public _streamtype As StreamType = StreamType.LIVE

    Sub New(lame As LameMP3FileWriter, guid As String, type As StreamType)

        Me.lame = lame
        Me.guid = guid
        _streamtype = type

    End Sub

End Class

''' <summary>
''' Holds the details of one certificate; each instance gets a fresh GUID in _guid when constructed,
''' and isActive starts False.
''' </summary>
Public Class sslcertificates

    Private _filename As String
    Private _password As String

    Public Property _guid As String
    Public Property Id As Integer
    Public Property CommonName As String
    Public Property Organization As String
    Public Property Issuer As String
    Public Property IssueDate As DateTime
    Public Property ExpirationDate As DateTime
    Public Property KeyUsage As String
    Public Property EncryptionStrength As Integer
    Public Property SignatureAlgorithm As String
    Public Property SerialNumber As String
    Public Property Status As String
    Public Property isActive As Boolean = False

    Sub New()

        _guid = Guid.NewGuid.ToString

    End Sub

    Public Property Filename As String
        Get
            Return _filename
        End Get
        Set(ByVal value As String)
            _filename = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

End Class

''' <summary>
''' Keeps grace-period state entirely as strings, so the flags start as the text "False" and the
''' player count as "0" rather than as Boolean or numeric values; every instance gets its own new
''' GUID.
''' </summary>
Public Class gracePeriod

    Private _datetimeStart As String
    Private _datetimeEnd As String
    Private _isGracePeriod As String = "False"
    Private _isExpired As String = "False"
    Private _hardwareId As String
    Private _playercount As String = "0"
    Public Property Id As Integer
    Public Property _guid As String

    Sub New()

        _guid = Guid.NewGuid.ToString


    End Sub

    Public Property datetimeStart As String
        Get
            Return _datetimeStart
        End Get
        Set(ByVal value As String)
            _datetimeStart = value
        End Set
    End Property

    Public Property datetimeEnd As String
        Get
            Return _datetimeEnd
        End Get
        Set(ByVal value As String)
            _datetimeEnd = value
        End Set
    End Property

    Public Property isGracePeriod As String
        Get
            Return _isGracePeriod
        End Get
        Set(ByVal value As String)
            _isGracePeriod = value
        End Set
    End Property

    Public Property isExpired As String
        Get
            Return _isExpired
        End Get
        Set(ByVal value As String)
            _isExpired = value
        End Set
    End Property

    Public Property hardwareID As String
        Get
            Return _hardwareId
        End Get
        Set(ByVal value As String)
            _hardwareId = value
        End Set
    End Property

    Public Property playerCount As String
        Get
            ' _playercount is already a String, so ToString returns the stored text as it is.
            Return _playercount.ToString
        End Get
        Set(ByVal value As String)
            _playercount = value
        End Set
    End Property

End Class

''' <summary>
''' Accepts raw audio through Write, never supports reading or seeking, and reports CanWrite only
''' while the LAME encoder exists.
''' </summary>
Public Class webencoder
    Inherits System.IO.Stream


    ''' <summary>
    ''' Array fields all share offset 16, so bytes, shorts and the other views refer to the one
    ''' array allocated as doubles.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private Class ArrayUnion
        <FieldOffset(0)> Public ReadOnly nBytes As Integer
        <FieldOffset(16)> Public ReadOnly bytes() As Byte
        <FieldOffset(16)> Public ReadOnly shorts() As Short
        <FieldOffset(16)> Public ReadOnly ints() As Integer
        <FieldOffset(16)> Public ReadOnly longs() As Int64
        <FieldOffset(16)> Public ReadOnly floats() As Single
        <FieldOffset(16)> Public ReadOnly doubles() As Double

        ''' <summary>
        ''' nBytes is always a multiple of 8 (see the constructor), so these divisions come out
        ''' exact.
        ''' </summary>
        Public ReadOnly Property nShorts() As Integer
            Get
                Return nBytes / 2
            End Get
        End Property
        Public ReadOnly Property nInts() As Integer
            Get
                Return nBytes / 4
            End Get
        End Property
        Public ReadOnly Property nLongs() As Integer
            Get
                Return nBytes / 8
            End Get
        End Property
        Public ReadOnly Property nFloats() As Integer
            Get
                Return nBytes / 4
            End Get
        End Property
        Public ReadOnly Property nDoubles() As Integer
            Get
                Return doubles.Length
            End Get
        End Property

        ''' <summary>
        ''' Rounds the request up to whole doubles. The "/" operator yields a floating value that is
        ''' then rounded, so 176400 bytes gives 22050.875, which rounds to 22051 doubles and 176408
        ''' bytes.
        ''' </summary>
        Public Sub New(ReqBytes As Integer)
            Dim reqDoubles As Integer = (ReqBytes + 7) / 8
            ReDim doubles(reqDoubles - 1)
            nBytes = reqDoubles * 8
        End Sub

        Private Sub New()
            Throw New Exception("Default constructor cannot be called for ArrayUnion")
        End Sub
    End Class

    Private _lame As LibMp3Lame
    Private inputFormat As Wave.WaveFormat

    Private m_TimerStream As New CCSTimer.EventTimer
    Private m_IsTimerStreamRunning As Boolean = False
    Private m_Milliseconds As UInt32 = 10

    Delegate Function delEncode() As Integer

    Dim _encode As delEncode = Nothing
    Public disposeOutput As Boolean = False
    Public guid As String


    Public lamelist As List(Of PlayerLameClass)

    Private ReadOnly myExitEvent As New System.Threading.ManualResetEvent(False)
    Public exitevent

    Private inBuffer As ArrayUnion = Nothing
    Private inPosition As Integer
    Protected outBuffer() As Byte
    Private _inputByteCount As Long = 0

    Public audiobuffer As BufferedWaveProvider

    Private _outputByteCount As Long = 0
    Public encodelist As New List(Of System.IO.Stream)

    Private Shared Sub LameMP3FileWriter()

    End Sub

    ''' <summary>
    ''' Rejects anything except mono or stereo 16-bit PCM or 32-bit float at 8000 to 48000 Hz before
    ''' any native encoder is created.
    ''' </summary>
    Sub New(format As WaveFormat, quality As LAMEPreset, Optional bitrate As Integer = 320)

        If format Is Nothing Then Throw New System.ArgumentNullException("format")
        If (format.Channels <> 1 AndAlso format.Channels <> 2) Then Throw New System.ArgumentException(String.Format("Unsupported number of channels {0}", format.Channels), "format")
        If (format.Encoding <> WaveFormatEncoding.Pcm AndAlso format.Encoding <> WaveFormatEncoding.IeeeFloat) Then Throw New ArgumentException(String.Format("Unsupported encoding format {0}", format.Encoding.ToString), "format")
        If (format.Encoding = WaveFormatEncoding.Pcm AndAlso format.BitsPerSample <> 16) Then Throw New ArgumentException(String.Format("Unsupported PCM sample size {0}", format.BitsPerSample), "format")
        If (format.Encoding = WaveFormatEncoding.IeeeFloat AndAlso format.BitsPerSample <> 32) Then Throw New ArgumentException(String.Format("Unsupported Float sample size {0}", format.BitsPerSample), "format")
        If (format.SampleRate < 8000 OrElse format.SampleRate > 48000) Then Throw New ArgumentException(String.Format("Unsupported Sample Rate {0}", format.SampleRate), "format")

        _lame = New LibMp3Lame()

        inputFormat = format

        ' The buffer holds 1.1 seconds; once it is full, newer samples are dropped rather than
        ' growing the buffer.
        audiobuffer = New Wave.BufferedWaveProvider(format) With {.DiscardOnBufferOverflow = True, .BufferDuration = New TimeSpan(0, 0, 0, 1, 100)}

        disposeOutput = False

        ' One second of input: Encode runs roughly once per second of audio, e.g. every 176408
        ' bytes for 44.1 kHz stereo 16-bit.
        inBuffer = New ArrayUnion(format.AverageBytesPerSecond)
        ' Output room is 1.25 bytes per sample frame of that second plus 7200; at 44100 Hz this is
        ' 55125 + 7200 = 62325 bytes.
        ReDim outBuffer(((format.SampleRate * 5) / 4) + 7200 - 1)

        _lame.InputSampleRate = format.SampleRate
        _lame.NumChannels = format.Channels
        _lame.SetPreset(quality)
        _lame.BitRate = bitrate
        ' Parameters must be set before InitParams; the timer is started only after LAME is ready.
        _lame.InitParams()

        lamelist = lamelist

        InitTimerStream()
        StartTimerStream()

    End Sub


    ''' <summary>
    ''' encodelist is the lock shared with HasStream, Encode and Flush, so listeners can be added
    ''' while encoding runs.
    ''' </summary>
    Sub AddStream(_stream As System.IO.Stream)

        SyncLock encodelist
            encodelist.Add(_stream)
        End SyncLock

    End Sub

    Function HasStream(_stream As System.IO.Stream) As Boolean

        SyncLock encodelist
            Return encodelist.Contains(_stream)
        End SyncLock

    End Function

    ''' <summary>
    ''' Matches the WaveIn DataAvailable handler signature; only the recorded byte count is queued.
    ''' </summary>
    Sub AddSamples(sender As Object, we As NAudio.Wave.WaveInEventArgs)

        audiobuffer.AddSamples(we.Buffer, 0, we.BytesRecorded)

    End Sub

    ''' <summary>
    ''' The flag is refreshed after stopping so OnTimerStream stops encoding on later ticks.
    ''' </summary>
    Private Sub StopTimerStream()

        If (m_TimerStream.IsRunning() = True) Then

            m_TimerStream.Stop()

            m_IsTimerStreamRunning = m_TimerStream.IsRunning()

        End If

    End Sub

    Private Sub StartTimerStream()

        Dim bRet As Boolean

        ' Ticks every m_Milliseconds (10 ms); OnTimerStream only works while
        ' m_IsTimerStreamRunning is True.
        bRet = m_TimerStream.Start(m_Milliseconds, 0)

        m_IsTimerStreamRunning = m_TimerStream.IsRunning()

    End Sub

    ' Held by a tick while it encodes and by Dispose while it closes LAME, so the native
    ' encoder is never closed under a running encode.
    Private ReadOnly encodeLock As New Object

    ''' <summary>
    ''' Any exception, including the one Encode throws once LAME has been disposed, is logged and
    ''' stops the timer for good; nothing restarts it.
    ''' </summary>
    Private Sub OnTimerStream()

        Try


            If m_IsTimerStreamRunning = True Then
                SyncLock encodeLock

                    ' One tick covers 10 ms of the input format, whole frames only. Read never
                    ' returns short: silence pads a starved buffer.
                    Dim tickBytes As Integer = inputFormat.AverageBytesPerSecond \ 100
                    ' For 22050 Hz mono 16-bit, 44100 \ 100 = 441 bytes, trimmed to 440 so it is
                    ' whole 2-byte frames.
                    tickBytes -= tickBytes Mod inputFormat.BlockAlign
                    Dim buffer As Byte() = New Byte(tickBytes - 1) {}

                    Dim read As Integer = audiobuffer.Read(buffer, 0, tickBytes)

                    Write(buffer, 0, read)
                End SyncLock

            End If

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            StopTimerStream()
        End Try

    End Sub

    Private Sub InitTimerStream()

        AddHandler m_TimerStream.TimerTick,
            AddressOf OnTimerStream

    End Sub

    Private Sub RemoveOldLameEncoder(guid As String)


        For i = 0 To lamelist.Count - 1

            lamelist.RemoveAt(i)

        Next

    End Sub

    ''' <summary>
    ''' Only the preset changes here; unlike UpdateEncoderBitrate, InitParams is not called
    ''' afterwards.
    ''' </summary>
    Sub UpdateEncoderQuality(quality As Integer)

        _lame.SetPreset(quality)

    End Sub

    Sub UpdateEncoderBitrate(bitrate As Integer)

        _lame.BitRate = bitrate
        _lame.InitParams()  'reinitialize;

    End Sub

    ''' <summary>
    ''' The timer is stopped first so no new tick begins, and then encodeLock waits for any tick
    ''' still encoding before LAME is released.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal final As Boolean)


        ' exitevent is untyped, so Set is bound at run time on whatever object the caller stored.
        If exitevent IsNot Nothing Then exitevent.Set()
        StopTimerStream()

        SyncLock encodeLock
            If _lame IsNot Nothing Then
                _lame.Dispose()
                _lame = Nothing
            End If
        End SyncLock
        MyBase.Dispose(final)

    End Sub

    ''' <summary>
    ''' Converts the bytes gathered in inBuffer into 16-bit samples, encodes them, sends any MP3
    ''' output to the listeners and empties the input buffer.
    ''' </summary>
    Private Sub Encode()

        If _lame Is Nothing Then
            Throw New InvalidOperationException("Output Stream closed.")
        End If

        ' With fewer bytes than one 16-bit sample per channel, nothing is encoded and inPosition
        ' is kept, so those bytes wait for the next call.
        If inPosition >= inputFormat.Channels * 2 Then

            ' LAME takes interleaved 16-bit samples; float input is scaled to 16-bit first.
            ' The union's views are bounds-checked as doubles, so samples are copied out.
            Dim pcm() As Short
            If inputFormat.Encoding = WaveFormatEncoding.IeeeFloat Then
                Dim f(inPosition \ 4 - 1) As Single
                Buffer.BlockCopy(inBuffer.bytes, 0, f, 0, f.Length * 4)
                ReDim pcm(f.Length - 1)
                For k As Integer = 0 To f.Length - 1
                    ' Scales to 16-bit and clamps. For example, 0.5 becomes 16383.5, which rounds
                    ' to 16384, and 1.2 becomes 39320.4, which clamps to 32767; NaN becomes 0.
                    pcm(k) = If(Single.IsNaN(f(k)), 0S, CShort(Math.Max(-32768.0F, Math.Min(32767.0F, f(k) * 32767.0F))))
                Next
            Else
                ReDim pcm(inPosition \ 2 - 1)
                Buffer.BlockCopy(inBuffer.bytes, 0, pcm, 0, pcm.Length * 2)
            End If
            ' LAME can buffer input and return zero bytes; output then arrives on a later call or
            ' from Flush.
            Dim numOutput As Integer = _lame.Write(pcm, pcm.Length, outBuffer, outBuffer.Length)

            If numOutput > 0 Then

                Dim sendstream As System.IO.Stream = Nothing

                ' The loop runs backwards so that removing a failed listener does not skip the
                ' next one. A listener whose write throws is removed from encodelist.
                SyncLock encodelist
                    For i = encodelist.Count - 1 To 0 Step -1

                        Try

                            sendstream = encodelist.Item(i)

                            sendstream.Write(outBuffer, 0, numOutput)
                        Catch ex As Exception

                            encodelist.Remove(sendstream)

                        End Try

                    Next
                End SyncLock


                _outputByteCount += numOutput

            End If

            ' inputs are counted even when LAME produced no output this call.
            _inputByteCount += inPosition

            inPosition = 0
        End If
    End Sub
    Private Event OnData As Action(Of Byte(), Integer)

    Public Sub BroadcastData(data() As Byte, sz As Integer)
        RaiseEvent OnData(data, sz)
    End Sub


    Public Overrides ReadOnly Property CanRead() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            Return _lame IsNot Nothing
        End Get
    End Property

    Public Overrides Property Position() As Long
        Get
            Return 0
        End Get
        Set(value As Long)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides ReadOnly Property Length() As Long
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Copies in pieces that fit the remaining space. With 176408-byte capacity, inPosition 176000
    ''' and count 1764, 408 bytes fill the buffer and trigger Encode, and the other 1356 bytes start
    ''' the next buffer.
    ''' </summary>
    Public Overrides Sub Write(buffer1() As Byte, offset As Integer, count As Integer)
        While count > 0
            Dim n As Integer = Math.Min(inBuffer.nBytes - inPosition, count)
            Buffer.BlockCopy(buffer1, offset, inBuffer.bytes, inPosition, n)
            inPosition += n
            count -= n
            offset += n

            If inPosition >= inBuffer.nBytes Then
                Encode()
            End If

        End While
    End Sub

    ''' <summary>
    ''' Encodes any partial input, then drains the frames LAME still holds. Listeners that fail are
    ''' dropped in the same way as in Encode.
    ''' </summary>
    Public Overrides Sub Flush()
        If inPosition > 0 Then
            Encode()
        End If

        Dim numOutput As Integer = _lame.Flush(outBuffer, outBuffer.Length)

        If numOutput > 0 Then


            Dim sendstream As System.IO.Stream = Nothing

            SyncLock encodelist
                For i = encodelist.Count - 1 To 0 Step -1

                    Try

                        sendstream = encodelist.Item(i)

                        sendstream.Write(outBuffer, 0, numOutput)

                    Catch ex As Exception

                        encodelist.Remove(sendstream)

                    End Try


                Next
            End SyncLock

            _outputByteCount += numOutput
        End If

        ' When disposeOutput is set, every listener stream is disposed after the last bytes are
        ' sent.
        If disposeOutput = True Then

            For i = 0 To encodelist.Count - 1

                encodelist(i).Dispose()

            Next
        End If

    End Sub

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub SetLength(value As Long)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Throw New NotImplementedException()
    End Function


End Class
