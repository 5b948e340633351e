' A fixed-capacity in-memory byte queue that NAudio can read as a wave provider. AddSamples puts
' bytes into a CircularBuffer3 that is created on the first add, with overwrite disabled, and both
' Read methods take bytes out of it. Capacity defaults to five seconds of audio and can only be
' grown through BufferDuration. StopAdd and StartAdd gate the adding side only, so reads keep
' draining what is already queued.
Imports ccsCircularBuffer
Imports NAudio.Wave

Public Class ccsBufferProvider
    Implements IWaveProvider

    Public Event BufferEmpty()
    Public Event BufferNotEmpty()
    Private circularBuffer As CircularBuffer3(Of Byte)
    Private ReadOnly waveFormat As WaveFormat
    Private isEmpty As Boolean = True
    Private _stopadd As Boolean = False

    Public Sub New(ByVal waveFormat As WaveFormat)

        Me.waveFormat = waveFormat
        ' Five seconds of audio; at 44100 Hz stereo 16-bit that is 176400 * 5 = 882000 bytes.
        BufferLength = waveFormat.AverageBytesPerSecond * 5
        ReadFully = True
    End Sub


    Public Property ReadFully As Boolean

    Public Property BufferLength As Integer
    Public Sub StopAdd()
        _stopadd = True
    End Sub

    Public Sub StartAdd()
        _stopadd = False
    End Sub
    Public Property BufferDuration() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(CDbl(BufferLength) / waveFormat.AverageBytesPerSecond)
        End Get
        Set(ByVal value As TimeSpan)
            BufferLength = value.TotalSeconds * waveFormat.AverageBytesPerSecond
            If Not (circularBuffer Is Nothing) Then
                ' Capacity only grows. Before the first add, only BufferLength changes, and the
                ' queue is later created at that size.
                If BufferLength > circularBuffer.Capacity Then
                    circularBuffer.Capacity = BufferLength
                End If
            End If


        End Set
    End Property
    Public Property DiscardOnBufferOverflow As Boolean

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


    Private ReadOnly Property waveformat1 As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return waveFormat
        End Get

    End Property

    ''' <summary>
    ''' Stores what fits (never overwrites) and returns the number of bytes stored; after StopAdd
    ''' nothing is stored until StartAdd.
    ''' </summary>
    Public Function AddSamples(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        If _stopadd Then Return 0

        If circularBuffer Is Nothing Then
            ' Created at the BufferLength in effect on the first add.
            circularBuffer = New CircularBuffer3(Of Byte)(BufferLength)
            ' With overwrite disabled, bytes beyond the free space are dropped instead of
            ' replacing unread audio.
            circularBuffer.AllowOverwrite = False
        End If

        Return circularBuffer.Put(buffer, offset, count)


    End Function
    Public Sub ClearBuffer()
        If Not (circularBuffer Is Nothing) Then circularBuffer.Clear()
    End Sub

    ''' <summary>
    ''' Serves the NAudio interface; it returns 0 while nothing has been added yet.
    ''' </summary>
    Private Function Read1(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
        Dim bytesRead As Integer = 0
        If Not (circularBuffer Is Nothing) Then

            bytesRead = circularBuffer.Get(buffer, offset, count)

        End If

        Return bytesRead
    End Function

    ''' <summary>
    ''' Same behaviour as the interface read, exposed for direct callers.
    ''' </summary>
    Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, count As Integer) As Integer
        Dim bytesRead As Integer = 0
        If Not (circularBuffer Is Nothing) Then

            bytesRead = circularBuffer.Get(buffer, offset, count)

        End If


        Return bytesRead
    End Function


End Class
