''' <summary>
''' Holds audio in two equal-size buffers, ping and pong, and exposes the one chosen by ActiveBuffer
''' as a NAudio wave provider. Writers call AddSamples, which fills the active buffer, spills any
''' bytes it could not take into the other buffer, and reports whether the active buffer is full so
''' the caller can call ToggleBuffer. Read, used by NAudio, drains the active buffer and pads with
''' zero bytes, while ReadActive and ReadInActive read either side without padding. Both buffers
''' share the wave format and duration, and clearing can target either side or both.
''' </summary>
Public Class writePingPongProviders
    Implements NAudio.Wave.IWaveProvider
    Public Event bufferFull()
    Public circularBufferPing As ccsBufferProvider
    Public circularBufferPong As ccsBufferProvider
    Private _waveFormat As NAudio.Wave.WaveFormat
    Public Enum bufferType
        PING = 0
        PONG = 1
    End Enum
    ''' <summary>
    ''' Starts as PING, the enum's zero value, so writes and reads go to circularBufferPing until
    ''' ToggleBuffer is called.
    ''' </summary>
    Private _activeBuffer As bufferType
    Private _ReadFully As Boolean
    ''' <summary>
    ''' Taken from circularBufferPing once in the constructor. A later BufferDuration change does
    ''' not update it.
    ''' </summary>
    Public buffersize As Integer


    Public Property ReadFully As Boolean
        Get
            Return _ReadFully
        End Get
        Set(value As Boolean)
            _ReadFully = value
        End Set
    End Property
    ''' <summary>
    ''' Both buffers get the same format and duration, so they start with the same capacity.
    ''' ReadFully starts as True.
    ''' </summary>
    Public Sub New(waveFormat As NAudio.Wave.WaveFormat, bufferlength As TimeSpan)
        Me._waveFormat = waveFormat
        ReadFully = True
        circularBufferPing = New ccsBufferProvider(waveFormat) With {
            .BufferDuration = bufferlength
        }
        buffersize = circularBufferPing.BufferLength
        circularBufferPong = New ccsBufferProvider(waveFormat) With {
            .BufferDuration = bufferlength
        }
    End Sub

    Public Property ActiveBuffer As bufferType
        Get
            Return _activeBuffer
        End Get
        Set(value As bufferType)
            _activeBuffer = value
        End Set
    End Property

    ''' <summary>
    ''' Only flips the selector: no bytes move and neither buffer is cleared. Any data already
    ''' spilled into the other buffer becomes the start of the newly active one.
    ''' </summary>
    Public Sub ToggleBuffer()
        If ActiveBuffer = bufferType.PING Then
            ActiveBuffer = bufferType.PONG
        Else
            ActiveBuffer = bufferType.PING
        End If
    End Sub

    Public ReadOnly Property BufferLength As Integer
        Get
            If ActiveBuffer = bufferType.PING Then
                Return circularBufferPing.BufferLength
            Else
                Return circularBufferPong.BufferLength
            End If

        End Get
    End Property

    ''' <summary>
    ''' The setter applies the value to both buffers so they keep equal capacity. The getter returns
    ''' the active buffer's value.
    ''' </summary>
    Public Property BufferDuration As TimeSpan
        Get
            If ActiveBuffer = bufferType.PING Then
                Return circularBufferPing.BufferDuration
            Else
                Return circularBufferPong.BufferDuration
            End If

        End Get
        Set(value As TimeSpan)
            circularBufferPing.BufferDuration = value
            circularBufferPong.BufferDuration = value
        End Set
    End Property
    Private _DiscardOnBufferOverflow As Boolean

    Public Property DiscardOnBufferOverflow As Boolean
        Get
            Return _DiscardOnBufferOverflow
        End Get
        Set(value As Boolean)
            _DiscardOnBufferOverflow = value
        End Set
    End Property

    Public ReadOnly Property BufferedBytes As Integer
        Get
            If ActiveBuffer = bufferType.PING Then
                Return circularBufferPing.BufferedBytes
            Else
                Return circularBufferPong.BufferedBytes
            End If

        End Get
    End Property

    Public ReadOnly Property BufferedDuration As TimeSpan
        Get
            If ActiveBuffer = bufferType.PING Then
                Return circularBufferPing.BufferedDuration
            Else
                Return circularBufferPong.BufferedDuration
            End If

        End Get
    End Property

    Public ReadOnly Property WaveFormat As NAudio.Wave.WaveFormat Implements NAudio.Wave.IWaveProvider.WaveFormat
        Get
            Return _waveFormat
        End Get
    End Property

    ''' <summary>
    ''' Example: PING is active with capacity 1000, 900 bytes buffered, and count 300. The ping
    ''' buffer returns 100, the other 200 go into pong starting at offset plus 100, and ping now
    ''' holds 1000, which equals BufferLength, so the result is True.
    ''' </summary>
    Public Function AddSamples(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Boolean
        Dim added As Integer = 0

        If ActiveBuffer = bufferType.PING Then

            added = circularBufferPing.AddSamples(buffer, offset, count)
            If (added <> count And added <> -1) Then 'we didn't add all the bytes available
                circularBufferPong.AddSamples(buffer, offset + added, count - added) 'add to other buffer
            End If
            If circularBufferPing.BufferedBytes = BufferLength Then 'Return True if the buffer is full
                Return True
            End If

        Else
            added = circularBufferPong.AddSamples(buffer, offset, count)
            If (added <> count And added <> -1) Then

                circularBufferPing.AddSamples(buffer, offset + added, count - added) 'add to other buffer
            End If
            If circularBufferPong.BufferedBytes = BufferLength Then 'Return True if the buffer is full
                Return True
            End If
        End If
        ' Reached only when the active buffer is not full. A -1 from its AddSamples still gives
        ' True, and any other value gives False.
        If added = -1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Example with ReadFully True: count 512 and 200 bytes buffered gives 200 real bytes followed
    ''' by 312 zero bytes and a result of 512, so the consumer never sees a short read. With
    ''' ReadFully False the result is 200.
    ''' </summary>
    Public Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer Implements NAudio.Wave.IWaveProvider.Read
        Dim bytesRead As Integer = 0
        If ActiveBuffer = bufferType.PING Then

            bytesRead = circularBufferPing.Read(buffer, offset, count)
        Else
            bytesRead = circularBufferPong.Read(buffer, offset, count)
        End If

        If (ReadFully AndAlso bytesRead < count) Then

            Array.Clear(buffer, offset + bytesRead, count - bytesRead)
            bytesRead = count
        End If
        Return bytesRead
    End Function

    ''' <summary>
    ''' Reads from whichever buffer is not active, without zero padding, so the result can be less
    ''' than count.
    ''' </summary>
    Public Function ReadInActive(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim bytesRead As Integer = 0

        If ActiveBuffer = bufferType.PING Then
            bytesRead = circularBufferPong.Read(buffer, offset, count)

        Else

            bytesRead = circularBufferPing.Read(buffer, offset, count)

        End If


        Return bytesRead
    End Function

    ''' <summary>
    ''' Reads the same buffer as Read but without zero padding, so it returns the real byte count.
    ''' </summary>
    Public Function ReadActive(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim bytesRead As Integer = 0

        If ActiveBuffer = bufferType.PING Then
            bytesRead = circularBufferPing.Read(buffer, offset, count)

        Else

            bytesRead = circularBufferPong.Read(buffer, offset, count)

        End If

        Return bytesRead
    End Function

    ''' <summary>
    ''' Clears the side that ActiveBuffer does not point to, for example pong while PING is active.
    ''' </summary>
    Public Sub ClearInactiveBuffer()
        If ActiveBuffer = bufferType.PING Then
            circularBufferPong.ClearBuffer()
        Else

            circularBufferPing.ClearBuffer()
        End If
    End Sub

    Public Sub ClearActiveBuffer()
        If ActiveBuffer = bufferType.PING Then
            circularBufferPing.ClearBuffer()
        Else
            circularBufferPong.ClearBuffer()
        End If
    End Sub

    ''' <summary>
    ''' Clears both sides regardless of ActiveBuffer.
    ''' </summary>
    Public Sub ClearBuffer()
        circularBufferPong.ClearBuffer()
        circularBufferPing.ClearBuffer()
    End Sub

End Class
