Imports NAudio.Wave

''' <summary>
''' Fixed-length memory ring for short delays. Every sample written goes in; Read takes the
''' distance behind the writer (in bytes) instead of a buffer offset.
''' </summary>
Public Class memoryBufferProvider2
    Public circularBuffer As DordaTroCircularBuffer
    Private ReadOnly waveFormat As WaveFormat

    Public Sub New(ByVal waveFormat As WaveFormat, ByVal length As TimeSpan)
        Me.waveFormat = waveFormat
        circularBuffer = New DordaTroCircularBuffer(CInt(Helpers.TimeSpanToBytes(length, waveFormat)))
    End Sub

    Public ReadOnly Property BufferLength As Integer
        Get
            Return circularBuffer.MaxLength
        End Get
    End Property

    Public ReadOnly Property BufferDuration As TimeSpan
        Get
            Return TimeSpan.FromSeconds(CDbl(BufferLength) / waveFormat.AverageBytesPerSecond)
        End Get
    End Property

    Public Sub AddSamples(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        circularBuffer.Write(buffer, offset, count)
    End Sub

    ''' <summary>
    ''' Reads count bytes starting delayBytes behind the write position.
    ''' </summary>
    Public Function Read(ByVal buffer() As Byte, ByVal delayBytes As Long, ByVal count As Integer) As Integer
        Return circularBuffer.Read(buffer, 0, count, delayBytes)
    End Function

    Public Sub ClearBuffer()
        circularBuffer.Reset()
    End Sub
End Class
