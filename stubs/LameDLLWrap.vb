' Stand-in for the LameDLLWrap library (LibMp3Lame, LAMEPreset, LameMP3FileWriter): MP3 encoding is handed on
' to the system LAME library (Debian package libmp3lame0, libmp3lame.so.0) through DllImport.

Imports System.Runtime.InteropServices

Namespace LameDLLWrap

    ''' <summary>LAME presets, values as in lame.h (preset_mode); 8..320 are ABR bitrates in kbps.</summary>
    Public Enum LAMEPreset As Integer
        ABR_8 = 8
        ABR_16 = 16
        ABR_24 = 24
        ABR_32 = 32
        ABR_40 = 40
        ABR_48 = 48
        ABR_56 = 56
        ABR_64 = 64
        ABR_80 = 80
        ABR_96 = 96
        ABR_112 = 112
        ABR_128 = 128
        ABR_160 = 160
        ABR_192 = 192
        ABR_224 = 224
        ABR_256 = 256
        ABR_320 = 320
        V9 = 410
        V8 = 420
        V7 = 430
        V6 = 440
        V5 = 450
        V4 = 460
        V3 = 470
        V2 = 480
        V1 = 490
        V0 = 500
        R3MIX = 1000
        STANDARD = 1001
        EXTREME = 1002
        INSANE = 1003
        STANDARD_FAST = 1004
        EXTREME_FAST = 1005
        MEDIUM = 1006
        MEDIUM_FAST = 1007
    End Enum

    ''' <summary>The MP3 file writer type the player lists hold; no member of it is used.</summary>
    Public Class LameMP3FileWriter
    End Class

    Public Class LibMp3Lame
        Implements IDisposable

        Private Const LameLib As String = "libmp3lame.so.0"

        <DllImport(LameLib)> Private Shared Function lame_init() As IntPtr
        End Function
        <DllImport(LameLib)> Private Shared Function lame_close(gfp As IntPtr) As Integer
        End Function
        <DllImport(LameLib)> Private Shared Function lame_set_in_samplerate(gfp As IntPtr, value As Integer) As Integer
        End Function
        <DllImport(LameLib)> Private Shared Function lame_set_num_channels(gfp As IntPtr, value As Integer) As Integer
        End Function
        <DllImport(LameLib)> Private Shared Function lame_set_brate(gfp As IntPtr, value As Integer) As Integer
        End Function
        <DllImport(LameLib)> Private Shared Function lame_set_preset(gfp As IntPtr, value As Integer) As Integer
        End Function
        <DllImport(LameLib)> Private Shared Function lame_init_params(gfp As IntPtr) As Integer
        End Function
        <DllImport(LameLib)> Private Shared Function lame_encode_buffer_interleaved(gfp As IntPtr, pcm As IntPtr, samplesPerChannel As Integer,
                                                                              mp3buf As IntPtr, mp3bufSize As Integer) As Integer
        End Function
        <DllImport(LameLib)> Private Shared Function lame_encode_buffer(gfp As IntPtr, left As IntPtr, right As IntPtr, samples As Integer,
                                                                  mp3buf As IntPtr, mp3bufSize As Integer) As Integer
        End Function
        <DllImport(LameLib)> Private Shared Function lame_encode_flush(gfp As IntPtr, mp3buf As IntPtr, size As Integer) As Integer
        End Function

        Private _gfp As IntPtr
        Private _initialised As Boolean
        Private _rate As Integer = 44100
        Private _channels As Integer = 2
        Private _bitRate As Integer = 128
        Private _preset As Integer = -1
        Private _bitRateSet As Boolean

        Public Sub New()
            _gfp = lame_init()
            If _gfp = IntPtr.Zero Then Throw New InvalidOperationException("lame_init failed")
        End Sub

        Public Property InputSampleRate As Integer
            Get
                Return _rate
            End Get
            Set(value As Integer)
                _rate = value
                lame_set_in_samplerate(Context(), value)
            End Set
        End Property

        Public Property NumChannels As Integer
            Get
                Return _channels
            End Get
            Set(value As Integer)
                _channels = value
                lame_set_num_channels(Context(), value)
            End Set
        End Property

        Public Property BitRate As Integer
            Get
                Return _bitRate
            End Get
            Set(value As Integer)
                _bitRate = value
                _bitRateSet = True
                lame_set_brate(Context(), value)
            End Set
        End Property

        Public Sub SetPreset(preset As LAMEPreset)
            _preset = preset
            lame_set_preset(Context(), preset)
        End Sub

        ''' <summary>Applies the settings. LAME takes its parameters once per context, so a second call starts a
        ''' fresh context with the settings given so far.</summary>
        Public Sub InitParams()
            If _initialised Then
                lame_close(_gfp)
                _gfp = lame_init()
                If _gfp = IntPtr.Zero Then Throw New InvalidOperationException("lame_init failed")
                lame_set_in_samplerate(_gfp, _rate)
                lame_set_num_channels(_gfp, _channels)
                If _preset >= 0 Then lame_set_preset(_gfp, _preset)
                If _bitRateSet Then lame_set_brate(_gfp, _bitRate)
            End If
            If lame_init_params(_gfp) < 0 Then Throw New InvalidOperationException("lame_init_params failed")
            _initialised = True
        End Sub

        ''' <summary>Encodes nSamples interleaved 16-bit samples (all channels together) into output.
        ''' Returns the MP3 byte count, or a negative LAME error code.</summary>
        Public Function Write(samples As Short(), nSamples As Integer, output As Byte(), outputSize As Integer) As Integer
            Dim gfp As IntPtr = Context()
            Dim pin As GCHandle = GCHandle.Alloc(samples, GCHandleType.Pinned)
            Dim pinOut As GCHandle = GCHandle.Alloc(output, GCHandleType.Pinned)
            Try
                Dim pcm As IntPtr = pin.AddrOfPinnedObject()
                Dim mp3 As IntPtr = pinOut.AddrOfPinnedObject()
                If _channels = 1 Then
                    Return lame_encode_buffer(gfp, pcm, pcm, nSamples, mp3, outputSize)
                End If
                Return lame_encode_buffer_interleaved(gfp, pcm, nSamples \ _channels, mp3, outputSize)
            Finally
                pinOut.Free()
                pin.Free()
            End Try
        End Function

        ''' <summary>Writes LAME's last frames into output; returns the byte count.</summary>
        Public Function Flush(output As Byte(), outputSize As Integer) As Integer
            Dim gfp As IntPtr = Context()
            Dim pinOut As GCHandle = GCHandle.Alloc(output, GCHandleType.Pinned)
            Try
                Return lame_encode_flush(gfp, pinOut.AddrOfPinnedObject(), outputSize)
            Finally
                pinOut.Free()
            End Try
        End Function

        Private Function Context() As IntPtr
            If _gfp = IntPtr.Zero Then Throw New ObjectDisposedException("LibMp3Lame")
            Return _gfp
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _gfp <> IntPtr.Zero Then
                lame_close(_gfp)
                _gfp = IntPtr.Zero
            End If
        End Sub
    End Class

End Namespace
