' Stand-in for NAudio's AsioTimeInfo, which NAudio 1.10 declares Friend. ccAsioOut.CaptureAsioTime names
' NAudio.Wave.Asio.AsioTimeInfo; this public copy is the one the compiler can reach. The ASIO stand-in
' (ccsAsio.vb) fills it once per buffer.

Namespace NAudio.Wave.Asio

    Public Structure AsioTimeInfo
        ''' <summary>Playback speed; 1.0 = nominal.</summary>
        Public speed As Double
        ''' <summary>System time of the buffer start, in nanoseconds.</summary>
        Public systemTime As Asio64Bit
        ''' <summary>Frames since the driver started.</summary>
        Public samplePosition As Asio64Bit
        Public sampleRate As Double
        ''' <summary>Validity bits: 1 system time, 2 sample position, 4 sample rate, 8 speed,
        ''' 16 sample rate changed, 32 clock source changed.</summary>
        Public flags As Integer
    End Structure

End Namespace
