<Serializable()>
Public Class clientdata
    Public data As Byte()
    Public length As Integer
    Public datastring As String

    Sub New(ByVal data As Byte())
        Me.data = data
        ' Line breaks become literal \r and \n text so datastring holds the message on one line;
        ' length stays 0 here.
        datastring = Text.Encoding.UTF8.GetString(data).Replace(vbCrLf, "\r\n").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Sub

    Sub New(ByVal data As String)
        ' Literal \r, \n and \t sequences in the text are turned into real control characters
        ' before encoding.
        data = data.Replace("\r", vbCr).Replace("\n", vbLf).Replace("\t", vbTab)
        ' length counts characters before UTF-8 encoding, so it can differ from the byte count of
        ' data; for example "é" gives length 1 but 2 bytes.
        length = data.Length
        Me.data = Text.Encoding.UTF8.GetBytes(data)
        datastring = Text.Encoding.UTF8.GetString(Me.data).Replace(vbCrLf, "\r\n").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Sub

    Sub New()
    End Sub
End Class
''' <summary>
''' to distinguish the type and control data need to be cast to
''' </summary>
<Serializable()>
Public Class axiadata
    ''' <summary>
    ''' Axia control pointer, to be cast to required type
    ''' </summary>
    Public axiacontrol
    ''' <summary>
    ''' type of Axia console control, e.g. AxiaFader, AxiaButton, to cast Axiacontrol object to
    ''' </summary>
    Public type
End Class

''' <summary>
''' to distinguish the type and control data need to be cast to
''' </summary>
<Serializable()>
Public Class wsdata
    ''' <summary>
    ''' web socket control pointer, to be cast to required type
    ''' </summary>
    Public wscontrol
    ''' <summary>
    ''' type of websocket control, e.g. WSserver_fader, WSserver_button, to cast wscontrol object to
    ''' </summary>
    Public type
    Public server
End Class

''' <summary>
''' to distinguish the type and control data need to be cast to
''' </summary>
<Serializable()>
Public Class emberplusdata
    ''' <summary>
    ''' EmberPlus control pointer, to be cast to required type
    ''' </summary>
    Public emberpluscontrol
    ''' <summary>
    ''' type of console control, e.g. EmberFader, EmberButton, to cast emberpluscontrol object to
    ''' </summary>
    Public type
End Class

<Serializable()>
Public Class tzddata
    Public offset As String
End Class
