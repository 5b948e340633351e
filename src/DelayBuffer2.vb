' Delays a live audio stream and plays it back through NAudio, using memory for short delays and a
' disk-backed ring for long ones. AddSamples fills a ping-pong write buffer. When one half is
' full, the halves swap and a background thread copies the full half into the disk ring. Every
' sample also goes into an in-memory bypass buffer two intervals long. Read serves audio from the
' bypass buffer when the delay fits within two intervals, and otherwise from a ping-pong read
' buffer that is refilled from the ring on another thread. Read and write positions combine the
' ring positions with the bytes held in memory, and they wrap at _Size * filestoragecount.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ccsAsio
Imports ccsCircularBuffer
Imports ccsTimer
Imports NAudio.Wave

Public Class DelayBuffer2
    Implements IWaveProvider, IDisposable


    Public Enum Buffer
        PING
        PONG
    End Enum
    ''' <summary>
    ''' Disk-backed store of all audio taken in; its positions wrap at _Size * filestoragecount
    ''' bytes.
    ''' </summary>
    Private circularBuffer As DordaTroDiskRingBuffer
    Public writememoryBuffer As writePingPongProviders
    Public readmemoryBuffer As readPingPongProviders
    ''' <summary>
    ''' Bypass buffer of two intervals, used whenever the delay is short enough to be served without
    ''' disk.
    ''' </summary>
    Private writememoryBufferbypass As memoryBufferProvider2
    ''' <summary>
    ''' Staging arrays are one write half long; both flush and refill copy through them.
    ''' </summary>
    Private writeBuf As Byte()
    Private readBuf As Byte()
    Private _delayBy As TimeSpan

    Private ReadOnly waveFormat As WaveFormat
    Private isEmpty As Boolean = True
    Private _msoffset As Integer = 200
    Private _cough As Object
    Private _flag As Boolean = False
    Private _flag2 As Boolean = False
    Public filestoragecount As Integer = 8
    Private _flag3 As Boolean = False
    Private _flag4 As Boolean = False
    Private index As Integer
    ''' <summary>
    ''' Holds only the most recent flush thread, which is the one WaitForFlush joins.
    ''' </summary>
    Private flushThread As Thread

    Public filestorage As String = ""


    Public Event DelayFull()
    Public Event DelayNotFull()
    Public Event DelayEmpty()
    Public Event DelayNotEmpty()

    Public Event BufferEmpty()
    Public Event BufferNotEmpty()
    Public Event StopPlayBackRate()
    ''' <summary>
    ''' Length of one ping-pong half. At 48000 Hz, stereo, 16-bit, it comes to 1,920,000 bytes.
    ''' </summary>
    Public intervalTimespan As TimeSpan = New TimeSpan(0, 0, 10)
    Public intervalAsBytes As Long = 0
    Public firstScan As Boolean = True
    Public _stopwatch As Stopwatch
    Public useMemory As Boolean = True

    Public Sub New(ByVal waveFormat As WaveFormat, index As Integer, filestoragecount As Integer, ByVal totaltime As TimeSpan, Optional ByVal filestorage As String = "", Optional msoffset As Integer = 200)


        Me.waveFormat = waveFormat
        ' Total delay capacity in bytes. For example, 176400 bytes per second times 60 seconds
        ' gives 10,584,000.
        BufferLength = waveFormat.AverageBytesPerSecond * totaltime.TotalSeconds
        ReadFully = True
        _msoffset = msoffset
        Me.index = index
        Me.filestoragecount = filestoragecount
        writememoryBuffer = New writePingPongProviders(waveFormat, intervalTimespan)
        writememoryBufferbypass = New memoryBufferProvider2(waveFormat, intervalTimespan + intervalTimespan)
        ReDim writeBuf(0 To writememoryBuffer.BufferLength - 1)
        ReDim readBuf(0 To writememoryBuffer.BufferLength - 1)

        readmemoryBuffer = New readPingPongProviders(waveFormat, intervalTimespan)


        circularBuffer = New DordaTroDiskRingBuffer(BufferLength, index, filestoragecount, waveFormat, filestorage)
        intervalAsBytes = TimeSpanToBytes(intervalTimespan)
    End Sub


    Public Property delayBy As TimeSpan
        Get
            Return _delayBy

        End Get
        Set(value As TimeSpan)
            _delayBy = value
            ' Delays up to two intervals (20 s by default) are played from memory. With
            ' intervalAsBytes at 1,920,000, a 15 s delay of 1,440,000 bytes selects memory.
            If TimeSpanToBytes(value) <= intervalAsBytes * 2 Then
                useMemory = True
            Else
                useMemory = False
            End If
        End Set
    End Property

    Public Property ReadFully As Boolean

    Public Property BufferLength As ULong

    Public Sub Dispose()
        If Not (circularBuffer Is Nothing) Then
            ' The partly filled write half goes to disk after any flush still running, so the saved
            ' position and time cover all audio taken in.
            WaitForFlush()
            ' Sized to the bytes pending in the active write half; with none pending, the bound of
            ' -1 gives an empty array.
            Dim tail(writememoryBuffer.BufferedBytes - 1) As Byte
            circularBuffer.Write(tail, 0, writememoryBuffer.ReadActive(tail, 0, tail.Length))
            circularBuffer.dispose()
        End If
    End Sub

    Public Property _Size As Long
        Get
            Return circularBuffer._Size

        End Get
        Set
        End Set
    End Property

    Public Property _CircularReadPosition As Long
        Get
            Return circularBuffer._ReadPosition

        End Get
        Set
            circularBuffer._ReadPosition = Value
        End Set
    End Property
    Public Property _ReadPosition As Long
        Get

            If Not (circularBuffer Is Nothing) Then
                If useMemory = True Then
                    Dim buffered As Long = 0
                    ' Bytes held in the bypass buffer. When the read and write positions are
                    ' equal, the else branch counts the buffer as full.
                    If writememoryBufferbypass.circularBuffer.readPosition < writememoryBufferbypass.circularBuffer.writePosition Then
                        buffered = writememoryBufferbypass.circularBuffer.writePosition - writememoryBufferbypass.circularBuffer.readPosition
                    Else
                        buffered = writememoryBufferbypass.BufferLength - (writememoryBufferbypass.circularBuffer.readPosition - writememoryBufferbypass.circularBuffer.writePosition)
                    End If

                    ' Steps back from the write position by the bypassed bytes and wraps into the
                    ' ring's range. With a span of 8000, a write position of 100 and 300 buffered
                    ' gives 7800.
                    If _WritePosition - buffered < 0 Then
                        Return _Size * filestoragecount + _WritePosition - buffered
                    Else
                        Return _WritePosition - buffered
                    End If
                Else
                    ' Free space in the read buffer, added back after the position is moved back
                    ' by two intervals.
                    Dim futureBufferLength As Long = (readmemoryBuffer.BufferLength - readmemoryBuffer.BufferedBytes)
                    ' Wraps the result once in either direction so it stays within 0 to _Size *
                    ' filestoragecount.
                    If circularBuffer._ReadPosition - intervalAsBytes * 2 + futureBufferLength > _Size * filestoragecount Then
                        Return circularBuffer._ReadPosition - intervalAsBytes * 2 + futureBufferLength - _Size * filestoragecount

                    End If
                    If circularBuffer._ReadPosition - intervalAsBytes * 2 + futureBufferLength < 0 Then
                        Return circularBuffer._ReadPosition - intervalAsBytes * 2 + futureBufferLength + _Size * filestoragecount
                    End If
                    Return circularBuffer._ReadPosition - intervalAsBytes * 2 + futureBufferLength


                End If

            End If
            Return 0

        End Get
        Set
            circularBuffer._ReadPosition = value
        End Set
    End Property
    ''' <summary>
    ''' Waits for a running flush: while the full half is on its way to disk, _WritePosition
    ''' counts it in neither place.
    ''' </summary>
    Public Sub WaitForFlush()
        ' Does nothing when no flush has been started.
        flushThread?.Join()
    End Sub

    Public Property _WritePosition As Long
        Get
            If Not (circularBuffer Is Nothing) Then
                ' Counts the bytes still held in the write half as written. With a span of 8000, a
                ' ring position of 7900 and 300 buffered gives 200.
                If circularBuffer._WritePosition + writememoryBuffer.BufferedBytes > _Size * filestoragecount Then
                    Return circularBuffer._WritePosition + writememoryBuffer.BufferedBytes - _Size * filestoragecount

                End If
                Return circularBuffer._WritePosition + writememoryBuffer.BufferedBytes

            End If
            Return 0
        End Get
        Set
        End Set
    End Property
    Public Sub Reset()
        circularBuffer.Reset()
    End Sub

    Public Property AudioLoop As Boolean
        Get
            Return circularBuffer.AudioLooped
        End Get
        Set

        End Set
    End Property

    Public Property BufferDuration() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(CDbl(BufferLength) / waveFormat.AverageBytesPerSecond)
        End Get
        Set(ByVal value As TimeSpan)
            ' Only grows the ring, and only past its MaxLength; a smaller value changes
            ' BufferLength alone.
            BufferLength = value.TotalSeconds * waveFormat.AverageBytesPerSecond
            If Not (circularBuffer Is Nothing) Then
                If value.TotalSeconds * waveFormat.AverageBytesPerSecond > circularBuffer.MaxLength Then
                    circularBuffer.ReSizeBuffer(BufferLength)
                End If
            End If


        End Set
    End Property
    Public Function resetReadBuffer()

        If Not (readmemoryBuffer Is Nothing) Then
            ' Drops prefetched audio so the next read does not play data from the old position.
            readmemoryBuffer.ClearBuffer()
        End If
    End Function
    Private Function TimeSpanToBytes(ByVal time As TimeSpan) As Long


        Dim bytecount As Long = 0
        ' Bit depths other than 32 and 16 yield 0. For example, 0.5 s at 44100 Hz stereo 16-bit
        ' gives round(22050) * 2 * 2 = 88200 bytes.
        If waveFormat.BitsPerSample = 32 Then
            bytecount = CLng(Math.Round(time.TotalSeconds * waveFormat.SampleRate)) * waveFormat.Channels * 4
        ElseIf waveFormat.BitsPerSample = 16 Then
            bytecount = CLng(Math.Round(time.TotalSeconds * waveFormat.SampleRate)) * waveFormat.Channels * 2
        End If


        Return bytecount
    End Function

    Public Sub SetReadPosition(ByVal position As ULong)
        ' Clearing the read buffer afterwards keeps prefetched bytes from the old position from
        ' being played.
        circularBuffer.SetReadPosition(position)
        resetReadBuffer()

    End Sub

    Public Property DiscardOnBufferOverflow() As Boolean



    Public ReadOnly Property BufferedBytes As Integer

        Get

            If Not (circularBuffer Is Nothing) Then
                Return circularBuffer.Count
            End If
            Return 0

        End Get
    End Property

    Public ReadOnly Property BufferedDuration() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(CDbl(BufferedBytes) / waveFormat.AverageBytesPerSecond)
        End Get
    End Property

    Private ReadOnly Property WaveFormat1 As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return waveFormat
        End Get
    End Property


    Public Sub AddSamples(buffer As Byte(), offset As Integer, count As Integer)

        If circularBuffer Is Nothing Then
            ' Lazily created with an empty storage path if the ring has been released.
            circularBuffer = New DordaTroDiskRingBuffer(BufferLength, index, filestoragecount, waveFormat, "")
        End If

        If _stopwatch Is Nothing Then _stopwatch = New StopWatch()

        ' A True result marks the active half as full. The halves then swap, so new input lands in
        ' the other half while the full one is flushed.
        If writememoryBuffer.AddSamples(buffer, offset, count) = True Then
            'write the buffer to long term storage

            writememoryBuffer.ToggleBuffer()

            ' Runs off the audio thread. It copies the full inactive half through writeBuf into
            ' the ring at full length.
            flushThread = New Thread(
                Sub()
                    writememoryBuffer.ReadInActive(writeBuf, 0, writeBuf.Length)
                    circularBuffer.Write(writeBuf, 0, writeBuf.Length)

                End Sub)
            flushThread.Start()
        End If
        ' The bypass buffer gets every sample regardless of the flush, so short delays never wait
        ' on disk.
        writememoryBufferbypass.AddSamples(buffer, offset, count)
        _stopwatch.Stop()
        _stopwatch.Reset()

    End Sub


    Public Sub ClearBuffer()
        If Not (circularBuffer Is Nothing) Then
            circularBuffer.Reset()

        End If


    End Sub

    ''' <summary>
    ''' The count argument is replaced by the bytes available between the ring's read and write
    ''' positions, capped at one half. With a span of 8000, a read position of 7500 and a write
    ''' position of 500, it gives 1000.
    ''' </summary>
    Private Function LoadReadBuffer(buffer() As Byte, offset As Long, count As Long) As Long
        Dim bytesToRead As Long = count


        If circularBuffer._WritePosition < circularBuffer._ReadPosition Then
            bytesToRead = _Size * filestoragecount - (circularBuffer._ReadPosition - circularBuffer._WritePosition)
        Else
            bytesToRead = circularBuffer._WritePosition - circularBuffer._ReadPosition

        End If

        bytesToRead = Math.Min(bytesToRead, readBuf.Length)

        Return circularBuffer.Read(buffer, offset, bytesToRead)


    End Function
    Private Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer Implements IWaveProvider.Read
        Dim totalBytesRead As Integer

        ' On the first read, if the delay is longer than the bypass buffer, both read halves are
        ' preloaded from the ring so playback can start at once.
        If firstScan = True Then


            If readmemoryBuffer.isEmpty = True Then

                If delayBy.TotalSeconds > writememoryBufferbypass.BufferDuration.TotalSeconds Then
                    Dim readCount As Long = LoadReadBuffer(readBuf, 0, count)
                    readmemoryBuffer.AddSamplesActive(readBuf, 0, readCount)

                    readCount = LoadReadBuffer(readBuf, 0, count)

                    readmemoryBuffer.AddSamplesInactive(readBuf, 0, readCount)

                End If

            End If
            firstScan = False
        End If


        Dim delayBytes As Long
        delayBytes = 0
        delayBytes = TimeSpanToBytes(delayBy)


        ' Scratch array for draining whichever buffer is not used for output, so both are consumed
        ' at the same pace.
        Dim buf As Byte() = New Byte(0 To count - 1) {}

        If useMemory = False Then


            totalBytesRead = readmemoryBuffer.Read(buffer, offset, count)

            writememoryBufferbypass.Read(buf, 0, count)

        Else

            ' Memory path: the delay in bytes is passed as the offset argument of the bypass read.
            totalBytesRead = writememoryBufferbypass.Read(buffer, delayBytes, count)

            readmemoryBuffer.Read(buf, 0, count)
        End If


        ' When the read buffer runs out, the halves swap and the inactive half is refilled from
        ' the ring on a separate thread.
        If readmemoryBuffer.isEmpty = True Then
            readmemoryBuffer.ToggleBuffer()

            Dim thread As New Thread(
              Sub()


                  Dim readCount As Long = LoadReadBuffer(readBuf, 0, count)
                  readmemoryBuffer.AddSamplesInactive(readBuf, 0, readCount)


              End Sub)
            thread.Start()


        End If

        Return totalBytesRead



    End Function

    Private Sub Dispose1() Implements IDisposable.Dispose



        ' Dispose flushes the pending tail to disk before the references below are released.
        Dispose()
        circularBuffer = Nothing

        writememoryBuffer.ClearBuffer()
        writememoryBuffer = Nothing
        readmemoryBuffer.ClearBuffer()
        readmemoryBuffer = Nothing
        writememoryBufferbypass.ClearBuffer()
        writememoryBufferbypass = Nothing


    End Sub

End Class
