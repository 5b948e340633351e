''' <summary>
''' Copies a buffer into a fixed 57,601-byte array; longer input makes CopyTo throw.
''' </summary>
Public Class AudioSegment
    Public segment() As Byte = New Byte(0 To 57600) {}
    Public Sub New(ByVal buffer() As Byte)
        buffer.CopyTo(segment, 0)
    End Sub
End Class
