''' <summary>
''' Wraps a byte payload with a display string in which CR and LF appear as the escapes \r and \n.
''' The string constructor first turns those escapes, plus \t, into real control characters before
''' UTF-8 encoding. It also sets length, as the character count, while the byte-array constructor
''' leaves length at 0.
''' </summary>
<Serializable()>
Public Class tcpdata
    Public data As Byte()
    Public length As Integer
    Public sender As String
    Public datastring As String

    Sub New(ByVal data As Byte())
        Me.data = data
        Dim text As String = System.Text.Encoding.UTF8.GetString(data)
        datastring = text.Replace(vbCrLf, "\r\n").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Sub

    Sub New(ByVal data As String)
        data = data.Replace("\r", vbCr).Replace("\n", vbLf).Replace("\t", vbTab)
        Me.length = data.Length
        Me.data = System.Text.Encoding.UTF8.GetBytes(data)
        Dim text As String = System.Text.Encoding.UTF8.GetString(Me.data)
        datastring = text.Replace(vbCrLf, "\r\n").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Sub

    Sub New()

    End Sub

End Class
