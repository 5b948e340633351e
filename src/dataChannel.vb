' Ties one receiving endpoint to a list of sending endpoints and passes each received payload to
' the owning TZDUnit as a DATACLIENT command. buildPort picks the receiver class from dt and
' subscribes to its dataReceived event. connect, reBuildPort and close use receiver without a null
' check, so buildPort must run before any of them. connect starts the receiver on its own thread
' and connects the senders. sendMsg sends one payload through every sender. close and reBuildPort
' remove the event handler before disconnecting the old receiver, so that receiver no longer calls
' dataReceived.
Option Compare Text

Imports System.Text
Imports Newtonsoft.Json

<Serializable>
Public Class dataChannel
    Public id As String

    Public dt As dataType

    Public receiver As dChannelReceive
    <NonSerialized> Public rxThread As System.Threading.Thread
    Public senders As New List(Of dChannelSend)
    Public controlid As Integer = 0
    Public name As String = ""
    Public enabled As Boolean = True
    Public _loggingEnabled As Boolean = False
    Public sendInitMsg As Boolean = False
    Private _port As Integer
    Public address As String
    Public initMsg() As Byte
    Public _ctlid As Integer = 0
    <NonSerialized> <JsonIgnore> Public TZDunit As TZDUnit
    <NonSerialized> <JsonIgnore> Public log As log4net.ILog

    ''' <summary>
    ''' An empty portid gets a new GUID. That id then names both the logger and its file appender,
    ''' so each channel writes through its own logger into a file under the player's delay folder.
    ''' Me.log comes from that logger and not from the log argument.
    ''' </summary>
    Public Sub New(dt As dataType, port As Integer, ByRef TZDunit As TZDUnit, ByRef log As log4net.ILog, controlid As Integer, address As String, Optional portid As String = "")
        Me.TZDunit = TZDunit
        If portid = "" Then
            id = Guid.NewGuid().ToString
        Else
            id = portid
        End If

        _port = port
        Me.controlid = controlid
        Me.dt = dt
        Me.address = address
        Me.log = log4net.LogManager.GetLogger("DataPortAppender" & id)
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("DataPortAppender" & id, "INFO")
        Dim appender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("DataPortAppender_" & id, AppDomain.CurrentDomain.BaseDirectory & "\logs\dataports\Delay_" & TZDunit.playerid & "\rxdataserver.log")
        Logger4net.AddAppender2(Me.log, appender)

    End Sub

    Public Property loggingEnabled As Boolean
        Get
            Return _loggingEnabled
        End Get
        Set(value As Boolean)
            _loggingEnabled = value
        End Set
    End Property
    Public ReadOnly Property dataTypeString As String
        Get
            Return System.Enum.GetName(GetType(dataType), dt).ToUpper
        End Get
    End Property

    Public Property port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property

    ''' <summary>
    ''' Only tcp, udp and tcpclient are handled. Any other dt leaves receiver as Nothing, and the
    ''' AddHandler line then fails on it. For tcpclient, this channel's sendInitMsg and initMsg are
    ''' copied into the new client.
    ''' </summary>
    Public Sub buildPort()
        If dt = dataType.tcp Then
            receiver = New tcpDataReceive(port, id)
        ElseIf dt = dataType.udp Then
            receiver = New udpDataReceive(port, id)
        ElseIf dt = dataType.tcpclient Then
            receiver = New tcpDataClient(address, port, sendInitMsg, name, controlid, log, enabled, id) With {.sendInitMsg = sendInitMsg, .initMsg = initMsg}
        End If
        AddHandler receiver.dataReceived, AddressOf dataReceived
    End Sub

    ''' <summary>
    ''' The handler is removed before the receiver is disconnected, so the discarded receiver cannot
    ''' call into this channel. The new receiver is built but not connected.
    ''' </summary>
    Public Sub reBuildPort()
        RemoveHandler receiver.dataReceived, AddressOf dataReceived
        receiver.disconnect()
        receiver = Nothing
        buildPort()
    End Sub

    Public Sub connect()
        ' The receiver's connect runs on a new thread, so a slow connect does not hold up the
        ' caller. The senders connect on the calling thread, in list order.
        rxThread = New System.Threading.Thread(Sub() receiver.connect())
        rxThread.Start()
        senders.ForEach(Sub(x) x.connect())

    End Sub

    Public Sub addSend(send As dChannelSend)
        ' Adding the same instance twice is ignored. A sender added here is connected at once,
        ' even if connect has not run yet.
        If Not senders.Contains(send) Then
            senders.Add(send)
            send.connect()
        End If

    End Sub

    Public Sub removeSend(send As dChannelSend)
        If senders.Contains(send) Then
            send.disconnect()
            senders.Remove(send)
        End If

    End Sub

    ''' <summary>
    ''' The length argument is not used: the whole buffer is logged and queued. In the log text, any
    ''' receiver type other than udp is labelled TCP.
    ''' </summary>
    Public Sub dataReceived(data() As Byte, length As Integer)
        If enabled Then
            If loggingEnabled Then
                log.Info("[DELAY_" & TZDunit.playerid & " DATA PORT: " & If(receiver.type = dataType.udp, "UDP", "TCP") & " PORT: " & receiver.port & " RX]: " & Encoding.UTF8.GetString(data))
            End If
        End If
        If enabled Then
            Dim rxData As clientdata = New clientdata(data)
            rxData.length = data.Length
            ' Me is passed with the command, so the queued command keeps a reference to the
            ' channel it came from.
            TZDunit.AddCommand(rxData, CommandList.CommandType.DATACLIENT, Me)
        End If
    End Sub

    Public Sub DumpQueuedCommand()

    End Sub

    Public Sub close()
        ' Every sender is disconnected before the list is cleared. The receiver is then unhooked
        ' and disconnected, but it is kept in the field.
        For i As Integer = 0 To senders.Count - 1
            senders(i).disconnect()
        Next
        senders.Clear()
        RemoveHandler receiver.dataReceived, AddressOf dataReceived
        receiver.disconnect()
    End Sub

    Public Sub sendMsg(data() As Byte)
        ' This method does not check the channel's enabled flag. Each sender's send decides for
        ' itself.
        senders.ForEach(Sub(x) x.send(data))


    End Sub

End Class
