' Measures the real sample rate of an audio stream over ten-minute windows and keeps a rolling
' 24-hour history. sampleRateInCounter is fed counts through addSamples, while
' sampleRateOutCounter wraps an IWaveProvider and counts each Read. Both sum bytes or samples, and
' once a window's worth at 48 kHz has arrived they divide by the Stopwatch-measured elapsed time
' to get a rate. Each result becomes a sampleRateRecord in a FixedSizedQueue capped at one day of
' ten-minute entries.
Imports NAudio.CoreAudioApi
Imports System.Threading
Imports System.Timers
Imports System.Collections.Concurrent
Imports System.Linq
Imports System.ComponentModel
Imports NAudio.Wave
Imports Newtonsoft.Json
Imports Timer = System.Timers.Timer
Imports System.Security.Cryptography


Public Class sampleRateInCounter


    Public twentyfourshours As New TimeSpan(1, 0, 0, 0, 0)
    Public minuteinterval As Integer = 10
    ''' <summary>
    ''' Field initialisers run in declaration order, so minuteinterval must stay above interval and
    ''' the queue limit; the limit works out to 60 / 10 * 24 = 144 records.
    ''' </summary>
    Public interval As Integer = 60000 * minuteinterval
    Public start As DateTime = Nothing
    Private _startTicks As Long = 0
    Public _intervalSampleRate As Long
    Public lastSamplerate As Integer = 48000
    Public sampleRateRecordQueue As New FixedSizedQueue(Of sampleRateRecord) With {.Limit = (60 / minuteinterval * 24)}
    Public multipler As Integer = 0
    Public globalcounter As Integer
    Public firstTime As Boolean = True
    Public samples As Boolean = False
    Public _waveformat As WaveFormat

    Public log As log4net.ILog

    ''' <summary>
    ''' Seeds the history from storedRecords when given, otherwise with placeholder 48000 records,
    ''' then picks the per-millisecond threshold multiplier from the format.
    ''' </summary>
    Public Sub New(waveformat As WaveFormat, ByRef log As log4net.ILog, Optional storedRecords As List(Of sampleRateRecord) = Nothing, Optional samples As Boolean = False)
        Me.log = log
        If storedRecords IsNot Nothing AndAlso storedRecords.Count > 0 Then

            For i = 0 To storedRecords.Count - 1
                sampleRateRecordQueue.Enqueue(storedRecords.Item(i))
            Next

            ' Pads a short stored history up to the limit with 48000 placeholders continuing in
            ' ten-minute steps after the last stored record; a longer one is trimmed to its newest
            ' entries by Enqueue.
            Dim amountOfExtraTimestamps As Integer = sampleRateRecordQueue.Limit - storedRecords.Count

            If amountOfExtraTimestamps > 0 Then

                Dim dtstart As DateTime = storedRecords.Item(storedRecords.Count - 1).recordedTime.Add(New TimeSpan(0, 10, 0))
                For i = 0 To amountOfExtraTimestamps - 1
                    sampleRateRecordQueue.Enqueue(New sampleRateRecord(48000, 48000, dtstart))
                    dtstart = dtstart.Add(New TimeSpan(0, 10, 0))
                Next
            End If

        Else
            create24HourTimeStamps()
        End If
        Me.samples = samples

        _waveformat = waveformat

        If samples = True Then

            multipler = 48

        Else

            ' 192 = 48000 Hz * 2 channels * 2 bytes / 1000 ms, and 384 does the same with 4 bytes;
            ' other sample sizes use their own byte count. The largest threshold, 600000 * 384
            ' = 230,400,000, still fits in an Integer.
            If waveformat.BitsPerSample = 16 Then
                multipler = 192
            ElseIf waveformat.BitsPerSample = 32 Then
                multipler = 384
            Else
                multipler = 48 * 2 * waveformat.BitsPerSample \ 8
            End If

        End If
    End Sub
    ''' <summary>
    ''' Snapshot copy of the queue, oldest first, so callers can iterate while recording continues.
    ''' </summary>
    Public ReadOnly Property getSampleRate As List(Of sampleRateRecord)
        Get
            Return sampleRateRecordQueue.q.ToList
        End Get
    End Property

    ''' <summary>
    ''' Fills the history with 48000 placeholders spaced ten minutes apart starting 24 hours ago, so
    ''' there is a full day of points before the first measurement.
    ''' </summary>
    Public Sub create24HourTimeStamps()
        Dim dateToStart As DateTime = DateTime.Now.Subtract(New TimeSpan(24, 0, 0))
        For i = 0 To 60 / minuteinterval * 24
            sampleRateRecordQueue.Enqueue(New sampleRateRecord(48000, 48000, dateToStart))
            dateToStart = dateToStart.Add(New TimeSpan(0, 10, 0))
        Next

    End Sub

    ''' <summary>
    ''' Accumulates count and, once the total reaches interval * multipler, records one rate and
    ''' returns True; otherwise returns False. The first call of each window stamps its start.
    ''' </summary>
    Public Function addSamples(count As Integer, write As Long) As Boolean
        Dim dateTimeNow As DateTime = DateTime.UtcNow
        If globalcounter = 0 Then
            start = dateTimeNow
            _startTicks = Stopwatch.GetTimestamp()
        End If

        globalcounter += count

        ' With 16-bit audio the threshold is 600000 * 192 = 115,200,000 bytes, ten minutes of
        ' stereo data at 48 kHz.
        If globalcounter >= (interval * multipler) Then


            Dim now As Long = Stopwatch.GetTimestamp()
            ' Elapsed time comes from Stopwatch ticks, not the wall clock, so clock changes do not
            ' distort the rate.
            Dim milisecondsDifference As Double = (now - _startTicks) * 1000.0 / Stopwatch.Frequency
            Dim entry As sampleRateRecord = Nothing

            If samples = True Then

                entry = New sampleRateRecord((globalcounter / milisecondsDifference) * 1000, (globalcounter / milisecondsDifference) * 1000)

            Else
                ' Bytes are divided by two channels and the bytes per sample, then by elapsed ms,
                ' and scaled to seconds: 115,200,000 / 2 / 2 = 28,800,000 samples over 600,000 ms
                ' gives 48000.
                If _waveformat.BitsPerSample = 16 Then
                    entry = New sampleRateRecord(((globalcounter / 2) / 2 / milisecondsDifference) * 1000, (((globalcounter / 2) / 2) / milisecondsDifference) * 1000)
                ElseIf _waveformat.BitsPerSample = 32 Then
                    entry = New sampleRateRecord(((globalcounter / 2) / 4 / milisecondsDifference) * 1000, (((globalcounter / 2) / 4) / milisecondsDifference) * 1000)
                Else
                    entry = New sampleRateRecord(((globalcounter / 2) / (_waveformat.BitsPerSample / 8) / milisecondsDifference) * 1000, (((globalcounter / 2) / (_waveformat.BitsPerSample / 8)) / milisecondsDifference) * 1000)
                End If
            End If

            sampleRateRecordQueue.Enqueue(entry)


            ' Stored as an Integer, so the Double rate is rounded.
            lastSamplerate = entry.sampleRate


            ' Serialising and logging run on a separate thread to keep them off the caller's path.
            Dim thread As New System.Threading.Thread(Sub()
                                                           log.Debug(JsonConvert.SerializeObject(entry).ToString)
                                                       End Sub)

            thread.Start()

            globalcounter = 0

            Return True
        End If
        Return False
    End Function
End Class
''' <summary>
''' Pass-through IWaveProvider that measures how fast its consumer pulls data, using the same window
''' logic as sampleRateInCounter but without seeding the history.
''' </summary>
Public Class sampleRateOutCounter
    Implements IWaveProvider

    Public twentyfourshours As New TimeSpan(1, 0, 0, 0, 0)
    Public minuteinterval As Integer = 10
    Public start As DateTime = Nothing
    Private _startTicks As Long = 0
    Public _intervalSampleRate As Long
    Public lastSamplerate As Integer = 48000
    Public interval As Integer = 60000 * minuteinterval
    Public sampleRateRecordQueue As New FixedSizedQueue(Of sampleRateRecord) With {.Limit = (60 / minuteinterval * 24)}
    Public multipler As Integer = 0
    Public globalcounter As Integer
    Public firstTime As Boolean = True
    Public samples As Boolean = False
    Public _waveformat As WaveFormat
    Public Sub New(source As IWaveProvider, Optional samples As Boolean = False)

        Me.samples = samples
        ' sourceProvider must be assigned before the WaveFormat property is read below, since that
        ' property reads through to it.
        sourceProvider = source

        _waveformat = source.WaveFormat

        If samples = True Then

            multipler = 48

        Else

            If WaveFormat.BitsPerSample = 16 Then
                multipler = 192
            ElseIf WaveFormat.BitsPerSample = 32 Then
                multipler = 384
            Else
                multipler = 48 * 2 * WaveFormat.BitsPerSample \ 8
            End If

        End If
    End Sub

    Public sourceProvider As IWaveProvider

    Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return sourceProvider.WaveFormat
        End Get
    End Property

    ''' <summary>
    ''' Counts the requested count, not the bytes the source actually returns, then delegates the
    ''' read unchanged.
    ''' </summary>
    Public Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
        Dim dateTimeNow As DateTime = DateTime.UtcNow

        If globalcounter = 0 Then
            start = dateTimeNow
            _startTicks = Stopwatch.GetTimestamp()
        End If
        globalcounter += count

        If globalcounter >= (interval * multipler) Then

            Dim now As Long = Stopwatch.GetTimestamp()
            Dim milisecondsDifference As Double = (now - _startTicks) * 1000.0 / Stopwatch.Frequency
            Dim entry As sampleRateRecord = Nothing

            If samples Then
                entry = New sampleRateRecord((globalcounter / milisecondsDifference) * 1000, (globalcounter / milisecondsDifference) * 1000)
            Else

                If _waveformat.BitsPerSample = 16 Then
                    entry = New sampleRateRecord(((globalcounter / 2) / 2 / milisecondsDifference) * 1000, (((globalcounter / 2) / 2) / milisecondsDifference) * 1000)
                ElseIf _waveformat.BitsPerSample = 32 Then
                    entry = New sampleRateRecord(((globalcounter / 2) / 4 / milisecondsDifference) * 1000, (((globalcounter / 2) / 4) / milisecondsDifference) * 1000)
                Else
                    entry = New sampleRateRecord(((globalcounter / 2) / (_waveformat.BitsPerSample / 8) / milisecondsDifference) * 1000, (((globalcounter / 2) / (_waveformat.BitsPerSample / 8)) / milisecondsDifference) * 1000)
                End If
            End If

            sampleRateRecordQueue.Enqueue(entry)

            lastSamplerate = entry.sampleRate

            globalcounter = 0

            ' Raised synchronously on the reading thread after each new record.
            RaiseEvent updatePlayback()
        End If

        Return sourceProvider.Read(buffer, offset, count)
    End Function

    Public Event updatePlayback()
End Class
''' <summary>
''' One measured or placeholder rate with local and UTC timestamps; the counters pass the rate as
''' both arguments, rounded to Long for sampleRateInterval.
''' </summary>
<Serializable>
Public Class sampleRateRecord
    Public sampleRate As Double
    Public recordedTime As DateTime
    Public recordedTimeUTC As DateTime
    Public sampleRateInterval As Long = 0
    Public Sub New(sameplerate As Double, _sampleRateInterval As Long)
        sampleRateInterval = _sampleRateInterval
        sampleRate = sameplerate
        recordedTime = DateTime.Now
        recordedTimeUTC = recordedTime.ToUniversalTime
    End Sub
    Public Sub New(sameplerate As Double, _sampleRateInterval As Long, _date As DateTime)
        sampleRateInterval = _sampleRateInterval
        sampleRate = sameplerate
        recordedTime = _date
        ' A DateTime of Unspecified kind is treated as local by ToUniversalTime.
        recordedTimeUTC = recordedTime.ToUniversalTime
    End Sub
End Class
''' <summary>
''' Concurrent queue that drops its oldest items once Count exceeds Limit. Limit defaults to 0, so
''' it must be set before use or every Enqueue empties the queue.
''' </summary>
Public Class FixedSizedQueue(Of T)
    Public q As New ConcurrentQueue(Of T)

    Private lockObject As New Object

    Private _Limit As Integer
    Public Property Limit() As Integer
        Get
            Return _Limit
        End Get
        Set(ByVal value As Integer)
            _Limit = value
        End Set
    End Property

    Public Sub Enqueue(ByVal obj As T)
        q.Enqueue(obj)
        ' The add happens outside the lock, so Count can briefly exceed Limit; the lock only keeps
        ' trimming to one thread at a time.
        SyncLock lockObject
            Dim overflow As T
            While q.Count > Limit AndAlso q.TryDequeue(overflow)
                ' nothing to do
            End While
        End SyncLock
    End Sub
End Class
