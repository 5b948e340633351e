''' <summary>
''' Same shape as tcpdata without a sender: payload bytes plus an escaped display string. Here the
''' string constructor sets length to the UTF-8 byte count, so a multi-byte character adds more than
''' one; the byte-array constructor leaves length at 0.
''' </summary>
<Serializable()>
Public Class udpdata
    Public data As Byte()
    Public length As Integer
    Public datastring As String

    Sub New(ByVal data As Byte())
        Me.data = data
        Dim text As String = System.Text.Encoding.UTF8.GetString(data)
        datastring = text.Replace(vbCrLf, "\r\n").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Sub

    Sub New(ByVal data As String)
        data = data.Replace("\r", vbCr).Replace("\n", vbLf).Replace("\t", vbTab)
        Me.length = System.Text.Encoding.UTF8.GetByteCount(data)
        Me.data = System.Text.Encoding.UTF8.GetBytes(data)
        Dim text As String = System.Text.Encoding.UTF8.GetString(Me.data)
        datastring = text.Replace(vbCrLf, "\r\n").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Sub

    Sub New()

    End Sub


End Class
