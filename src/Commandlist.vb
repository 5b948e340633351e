' Holds one queued command: its payload, the connection a reply should go back on, its arrival
' times and the scheduled times derived from them. The constructor and the DelayTime setter keep
' the scheduled local and UTC times equal to arrival plus a delay in seconds. UpdateExecutionTime
' instead sets both pairs from a parsed time string. For TCP, UDP and DATACLIENT payloads a UTF-8
' preview of the first bytes is cached, and DataString shows that preview rather than reading the
' payload. Option Compare Text makes the string tests in DataString case-insensitive.
Option Compare Text
<Serializable()>
Public Class CommandList
    ''' <summary>
    ''' Arrival time in UTC and local time; the scheduled pair below is normally these plus the
    ''' delay.
    ''' </summary>
    Public utctime As Date
    Public localtime As Date
    Public scheduledlocaltime As Date
    Public scheduledutctime As Date
    Public data As Object
    ''' <summary>
    ''' Set to a new GUID string only by the four-argument constructor; the parameterless one leaves
    ''' it Nothing.
    ''' </summary>
    Public _guid As String
    Public datatype As CommandType
    Public resendboolean As Boolean = False
    Private _delaytime As Integer = 0
    ''' <summary>
    ''' Preview of up to 10 payload bytes; stays empty for AXIA, WS, EMBER and TZD commands.
    ''' </summary>
    Private _shortdatastring As String = ""
    Public returnhandle 'the TCP/UDP/WS connection that the reply should be sent too
    Sub UpdateReturnHandle(ByVal handle)
        Me.returnhandle = handle
    End Sub
    Sub New(ByVal datatype As CommandType, ByVal data As Object, ByVal returnhandle As Object, ByVal delaytime As Integer)
        utctime = Date.UtcNow
        localtime = Date.Now
        ' Must come after the two clock reads above, because the DelayTime setter derives the
        ' scheduled times from localtime and utctime; moved earlier, it would add the delay to the
        ' default date.
        Me.DelayTime = delaytime
        _guid = Guid.NewGuid.ToString
        Me.datatype = datatype
        Me.data = data
        Me.returnhandle = returnhandle
        If datatype = CommandList.CommandType.TCP Or datatype = CommandList.CommandType.UDP Or datatype = CommandList.CommandType.DATACLIENT Then
            ' The count comes from the payload's own length field, not from the array size, so a
            ' payload whose field is 0 copies nothing. The array bound of 10 gives 11 zeroed
            ' bytes, so at most 10 of them are filled.
            Dim length As Integer = Math.Min(data.length, 10)
            Dim shortbytes(10) As Byte
            Array.Copy(data.data, shortbytes, length)
            _shortdatastring = System.Text.Encoding.UTF8.GetString(shortbytes)
        End If
    End Sub
    Sub UpdateData(ByVal newData As Object, datatype As CommandType)
        Me.data = newData
        ' The short display text is rebuilt only for TCP, UDP and DATACLIENT payloads.
        If datatype = CommandList.CommandType.TCP Or datatype = CommandList.CommandType.UDP Then
            Dim length As Integer = Math.Min(newData.length, 10)
            Dim shortbytes(10) As Byte
            Array.Copy(newData.data, shortbytes, length)
            _shortdatastring = System.Text.Encoding.UTF8.GetString(shortbytes)
        ElseIf datatype = CommandList.CommandType.DATACLIENT Then
            Dim length As Integer = Math.Min(newData.length, 10)
            Dim shortbytes(10) As Byte
            Array.Copy(newData.data, shortbytes, length)
            _shortdatastring = System.Text.Encoding.UTF8.GetString(shortbytes)
        End If
    End Sub
    ''' <summary>
    ''' Treats time as the scheduled local time and backdates the arrival by offset; for TZD
    ''' commands the offset is ignored, so arrival equals schedule. Example: time 12:00:10 with a 10
    ''' second offset gives localtime 12:00:00. Date.Parse throws on text it cannot read, leaving
    ''' all four times unchanged. _delaytime is not changed here.
    ''' </summary>
    Sub UpdateExecutionTime(ByVal time As String, offset As TimeSpan)
        If datatype = CommandList.CommandType.TZD Then
            offset = TimeSpan.Zero
        End If
        Dim scheduledLocal As Date = Date.Parse(time)
        Dim arrivalLocal As Date = scheduledLocal.Subtract(offset)
        Me.localtime = arrivalLocal
        Me.scheduledlocaltime = scheduledLocal
        Me.utctime = Me.localtime.ToUniversalTime
        Me.scheduledutctime = Me.scheduledlocaltime.ToUniversalTime
    End Sub
    ''' <summary>
    ''' Reads the late-bound id of the reply handle for TCP, UDP, WS and DATACLIENT. It returns an
    ''' empty string for AXIA, EMBER and TZD without touching the handle.
    ''' </summary>
    ReadOnly Property ReturnHandleID
        Get
            If datatype = CommandList.CommandType.TCP Then Return returnhandle.id
            If datatype = CommandList.CommandType.UDP Then Return returnhandle.id
            If datatype = CommandList.CommandType.WS Then Return returnhandle.id
            If datatype = CommandList.CommandType.DATACLIENT Then Return returnhandle.id
            Return ""
        End Get
    End Property
    ReadOnly Property ShortDataString
        Get
            Return _shortdatastring
        End Get
    End Property
    ReadOnly Property LocalTimeString
        Get
            Return Me.localtime.ToString("HH:mm:ss dd/MM/yyyy")
        End Get
    End Property

    ReadOnly Property UTCTimeString
        Get
            Return Me.utctime.ToString("HH:mm:ss dd/MM/yyyy")
        End Get
    End Property

    ReadOnly Property ScheduledTimeString
        Get
            Return Me.scheduledlocaltime.ToString("HH:mm:ss dd/MM/yyyy")
        End Get
    End Property

    ReadOnly Property ScheduledUTCTimeString
        Get
            Return Me.scheduledutctime.ToString("HH:mm:ss dd/MM/yyyy")
        End Get
    End Property

    ReadOnly Property DataString
        Get
            Dim displayText
            ' A command type with no case below returns Nothing.
            Select Case datatype
                Case CommandType.AXIA
                    Dim commandtypetext As String = [Enum].GetName(GetType(AxiaControl.ControlType), data.axiacontrol)
                    Dim eq As String = ""
                    ' Controls 11 to 20 get a suffix built from the character whose code is
                    ' data.type, so 65 gives " -A". Controls 0 to 10 and any other value get no
                    ' suffix.
                    Select Case data.axiacontrol
                        Case 0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10
                        Case 11, 12, 13, 14, 15, 16, 17, 18, 19, 20
                            eq = " -" & Chr(data.type)
                    End Select
                    displayText = commandtypetext & eq
                Case CommandType.WS
                    ' WS and EMBER names are also looked up in AxiaControl.ControlType.
                    Dim commandtypetext As String = [Enum].GetName(GetType(AxiaControl.ControlType), data.wscontrol)
                    Dim eq As String = ""
                    Select Case data.wscontrol
                        Case 0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10
                        Case 11, 12, 13, 14, 15, 16, 17, 18, 19, 20
                            ' Any casing of "true" shows as 1; anything else shows as 0.
                            eq = " -" & If(data.type.ToString.ToLower = "true", "1", "0")
                    End Select
                    displayText = commandtypetext & eq
                Case CommandType.EMBER
                    Dim commandtypetext As String = [Enum].GetName(GetType(AxiaControl.ControlType), data.emberpluscontrol)
                    Dim eq As String = ""
                    Select Case data.emberpluscontrol
                        Case 0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10
                        Case 11, 12, 13, 14, 15, 16, 17, 18, 19, 20
                            ' Only a type equal to "76" shows True.
                            eq = " -" & If(data.type = "76", "True", "False")
                    End Select
                    displayText = commandtypetext & eq
                Case CommandType.TCP
                    If ShortDataString IsNot Nothing Then
                        ' Escapes line breaks so the preview stays on one line, and always appends
                        ' an ellipsis; for example, bytes A, B, CR, LF give AB\r\n followed by the
                        ' ellipsis.
                        displayText = ShortDataString.ToString.Replace(vbCrLf, "\r\n").Replace(vbCr, "\r").Replace(vbLf, "\n") & "..."
                    Else
                        displayText = "..."
                    End If
                Case CommandType.UDP
                    If ShortDataString IsNot Nothing Then
                        displayText = ShortDataString.ToString.Replace(vbCrLf, "\r\n").Replace(vbCr, "\r").Replace(vbLf, "\n") & "..."
                    Else
                        displayText = "..."
                    End If
                Case CommandType.DATACLIENT
                    If ShortDataString IsNot Nothing Then
                        displayText = ShortDataString.ToString.Replace(vbCrLf, "\r\n").Replace(vbCr, "\r").Replace(vbLf, "\n") & "..."
                    Else
                        displayText = "..."
                    End If
                Case CommandType.TZD
                    displayText = data.offset
            End Select
            Return displayText
        End Get
    End Property
    ReadOnly Property DataTypeString
        Get
            Dim displayText
            ' TCP, UDP and DATACLIENT each append a different late-bound field of the reply
            ' handle: port, _RXPORT and name.
            Select Case datatype
                Case CommandType.AXIA
                    displayText = [Enum].GetName(GetType(CommandType), datatype)
                Case CommandType.TCP
                    displayText = [Enum].GetName(GetType(CommandType), datatype) & " " & returnhandle.port
                Case CommandType.UDP
                    displayText = [Enum].GetName(GetType(CommandType), datatype) & " " & returnhandle._RXPORT
                Case CommandType.DATACLIENT
                    displayText = [Enum].GetName(GetType(CommandType), datatype) & " " & returnhandle.name
                Case CommandType.TZD
                    displayText = "DelayChange"
                Case CommandType.WS
                    displayText = "WheatStone"
                Case CommandType.EMBER
                    displayText = "Ember+"
            End Select
            Return displayText
        End Get
    End Property

    ''' <summary>
    ''' Leaves the times at the default date and the payload at Nothing, and does not run the
    ''' DelayTime setter.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Drops only the payload reference; the cached preview, and with it DataString for byte
    ''' payloads, is kept.
    ''' </summary>
    Public Sub RemoveDataPacket()
        data = Nothing
    End Sub
    Property DelayTime As Integer
        Get
            Return _delaytime
        End Get
        Set(value As Integer)
            _delaytime = value
            Me.scheduledlocaltime = Me.localtime.AddSeconds(value)
            Me.scheduledutctime = Me.utctime.AddSeconds(value)
        End Set
    End Property
    Sub UpdateDelayTime(value As Integer)
        DelayTime = value
    End Sub
    Public Enum CommandType
        TCP = 0
        UDP = 1
        AXIA = 2
        WS = 3
        EMBER = 4
        TZD = 5
        DATACLIENT = 6
    End Enum
End Class
