' Accepts TCP connections on one port and relays every message that any connected client sends to
' a list of tcpDataClientSend senders, logging each message first. The constructor creates the
' listener but does not start it. Listen only starts it, while ListenStart starts it and then runs
' a blocking accept loop, so ListenStart needs its own thread. Each accepted connection becomes a
' tcpClientServer whose dataReceived event calls processMessage, which hands the bytes to sendMsg.
' closeConnection stops the listener, the clients and the senders, and leaves the listener
' Nothing.
Option Compare Text

<Serializable()>
Public Class tcpDataClientReceive

    Private _rxport As Integer
    Public name As String
    Public id As String


    ''' <summary>
    ''' Senders that get each received message. addSend and removeSend add or remove a sender only
    ''' after a Contains check, and open or close that sender's connection as it joins or leaves.
    ''' </summary>
    <NonSerialized()>
    Public txlist As New List(Of tcpDataClientSend)


    <NonSerialized()>
    Dim listener As System.Net.Sockets.TcpListener

    ''' <summary>
    ''' Filled by the ListenStart accept loop, one entry per accepted connection, so closeConnection
    ''' and the rxport setter can stop them.
    ''' </summary>
    <NonSerialized()>
    Public connectedclients As New List(Of tcpClientServer)
    Public _dataType As dataType = dataType.tcp
    Public controlid As Integer = 0
    Public enabled As Boolean = True

    <NonSerialized()>
    <Newtonsoft.Json.JsonIgnore()>
    Public log As log4net.ILog
    <NonSerialized()>
    <Newtonsoft.Json.JsonIgnore()>
        Public TZDunit As TZDUnit

    ''' <summary>
    ''' An empty id gets a new GUID string, and the logger name is built from that id, for example
    ''' TCPClientAppender followed by the GUID, so instances with different ids log under different
    ''' names. The listener is bound on all local addresses but is not started here.
    ''' </summary>
    Public Sub New(rxport As Integer, unit As TZDUnit, controlid As Integer, Optional id As String = "")
        If (id = "") Then
            Me.id = System.Guid.NewGuid.ToString
        Else
            Me.id = id
        End If
        Me._rxport = rxport
        Me.TZDunit = unit
        Me.controlid = controlid
        listener = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, rxport)
        log = log4net.LogManager.GetLogger("TCPClientAppender" & Me.id)
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("TCPClientAppender" & Me.id, "INFO")
        Dim appender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("TCPClientAppender_" & Me.id, AppDomain.CurrentDomain.BaseDirectory & "\logs\tcp\tcpclientdataserver.log")
        Logger4net.AddAppender2(log, appender)

    End Sub


    ''' <summary>
    ''' Connected clients are stopped too, and the closed senders leave txlist.
    ''' </summary>
    Public Sub closeConnection()
        listener.Stop()
        listener = Nothing
        connectedclients.ForEach(Sub(c) c.stop_server())
        connectedclients.Clear()
        For i As Integer = 0 To txlist.Count - 1
            txlist(i).closeConnect()
        Next
        txlist.Clear()

    End Sub

    Public Property rxport As Integer
        Get
            Return _rxport

        End Get
        Set(ByVal value As Integer)
            ' Clients are stopped, the listener is rebound to the new port, and ListenStart runs on
            ' its own thread, so the setter returns at once.
            If (value <> _rxport) Then
                _rxport = value
                For i As Integer = 0 To connectedclients.Count - 1
                    connectedclients(i).stop_server()
                Next
                listener.Stop()
                listener = Nothing
                listener = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, rxport)
                Dim t As New System.Threading.Thread(AddressOf ListenStart) With {.IsBackground = True}
                t.Start()

            End If
        End Set
    End Property

    Public Property isConnected As Object
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Object)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property type As dataType
        Get
            Return _dataType
        End Get
    End Property

    Sub DumpQueuedCommand()


    End Sub
    ''' <summary>
    ''' Starts the listener without accepting any connections. A failure in Start, such as the port
    ''' already being bound, returns False instead of throwing.
    ''' </summary>
    Public Function Listen() As Boolean
        Try
            listener.Start()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Loops until AcceptTcpClient throws, which happens when closeConnection or the rxport setter
    ''' stops the listener. The exception is swallowed, so the thread simply ends.
    ''' </summary>
    Public Sub ListenStart()
        Try

            listener.Start()
            While True
                Dim client As New tcpClientServer(listener.AcceptTcpClient(), rxport, log)
                AddHandler client.dataReceived, AddressOf processMessage
                connectedclients.Add(client)
            End While
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Logs the whole array decoded as UTF-8, then forwards the same array to every sender in
    ''' txlist.
    ''' </summary>
    Public Sub processMessage(data As Byte(), length As Integer)

        log.Info("[TCP CLIENT RX]:" & Text.Encoding.UTF8.GetString(data))
        sendMsg(data)
    End Sub

    Public Sub sendMsg(data() As Byte)
        ' Sends in txlist order; each sender checks its own enabled flag. With no senders the
        ' message is only logged.
        txlist.ForEach(Sub(x) x.send(data))

    End Sub

    Public Sub addSend(send As tcpDataClientSend)
        ' Duplicates are ignored, so connect runs once per sender while that sender stays in the
        ' list.
        If Not txlist.Contains(send) Then
            txlist.Add(send)
            send.connect()
        End If

    End Sub

    ''' <summary>
    ''' The sender's connection is closed before it leaves the list. A sender that is not in the
    ''' list is left untouched.
    ''' </summary>
    Public Sub removeSend(send As tcpDataClientSend)
        If txlist.Contains(send) Then
            send.closeConnect()
            txlist.Remove(send)

        End If
    End Sub

End Class
