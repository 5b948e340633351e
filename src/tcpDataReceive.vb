' Implements dChannelReceive as a receive-only TCP channel: it listens on one port and re-raises
' every chunk that any accepted client delivers through its own dataReceived event. connect runs
' the accept loop on the caller's thread, and disconnect calls closeConnection, which stops the
' listener and the clients. Changing port restarts listening on a background thread. Several
' interface members return fixed values rather than stored state.
Option Compare Text
Imports System.Net, System.Net.Sockets, System.Text

<Serializable()>
Public Class tcpDataReceive
    Implements dChannelReceive

    ''' <summary>
    ''' Port the listener is bound to, read and changed through the port property.
    ''' </summary>
    Private _rxport As Integer
    Public name As String
    Public id As String

    <NonSerialized()>
    Public connectedclients As New List(Of tcpClientServer)

    <NonSerialized()>
    Dim listener As TcpListener

    Public _dataType As dataType = dataType.tcp

    ''' <summary>
    ''' Raised with the bytes and length that each tcpClientServer reports. Subscribers cannot tell
    ''' which client the data came from.
    ''' </summary>
    Public Event dataReceived As dChannelReceive.dataReceivedEventHandler Implements dChannelReceive.dataReceived

    ''' <summary>
    ''' Set to True by closeConnection and never cleared.
    ''' </summary>
    Public closeDown As Boolean = False


    ''' <summary>
    ''' With no id, a new GUID string is used. The listener is bound on all local addresses but only
    ''' starts in Listen or ListenStart.
    ''' </summary>
    Public Sub New(rxport As Integer, Optional id As String = "")
        If (id = "") Then
            Me.id = System.Guid.NewGuid().ToString()
        Else
            Me.id = id
        End If
        Me._rxport = rxport

        listener = New TcpListener(IPAddress.Any, rxport)
    End Sub

    ''' <summary>
    ''' Stopping the listener makes a blocked AcceptTcpClient throw, which ends the ListenStart
    ''' loop. The listener is Nothing after this, so Listen, ListenStart or a port change must not
    ''' follow. Accepted clients are closed too.
    ''' </summary>
    Public Sub closeConnection()
        closeDown = True
        listener.Stop()
        listener = Nothing
        connectedclients.ForEach(Sub(c) c.stop_server())
        connectedclients.Clear()

    End Sub

    Public Property port As Integer Implements dChannelReceive.port
        Get
            Return _rxport

        End Get
        Set(ByVal value As Integer)
            ' Assigning the same value does nothing. For example, going from 5000 to 6000 stops
            ' each client, stops the old listener (which ends the old accept loop), and starts a
            ' new loop on 6000. The stopped clients stay in connectedclients.
            If (value <> _rxport) Then
                _rxport = value
                For i As Integer = 0 To connectedclients.Count - 1
                    connectedclients(i).stop_server()
                Next
                listener.Stop()
                listener = Nothing
                listener = New TcpListener(IPAddress.Any, port)
                ' ListenStart runs on its own thread, so the setter returns at once.
                Dim t As New System.Threading.Thread(AddressOf ListenStart) With {.IsBackground = True}
                t.Start()

            End If
        End Set
    End Property


    ''' <summary>
    ''' Always reports True whether or not the listener is running, and assignments are ignored.
    ''' </summary>
    Public Property isConnected As Boolean Implements dChannelReceive.isConnected
        Get
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public ReadOnly Property type As dataType Implements dChannelReceive.type
        Get
            Return _dataType
        End Get
    End Property
    Private _accessList As New List(Of accessList)
    ''' <summary>
    ''' The setter swaps in the given list, so later addACL and removeAcl calls change that list
    ''' rather than the old one.
    ''' </summary>
    Public Property accessList As List(Of accessList) Implements dChannelReceive.accessList
        Get
            Return _accessList
        End Get
        Set(value As List(Of accessList))
            _accessList = value
        End Set
    End Property
    Private _loggingEnabled As Boolean = False
    Public Property loggingEnabled As Boolean Implements dChannelReceive.loggingEnabled
        Get
            Return _loggingEnabled
        End Get
        Set(value As Boolean)
            _loggingEnabled = value
        End Set
    End Property

    Public Property address As String Implements dChannelReceive.address
        Get
            Return ""
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Gives interface callers the public name field.
    ''' </summary>
    Private Property name1 As String Implements dChannelReceive.name
        Get
            Return name
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property ctlid As Integer Implements dChannelReceive.ctlid
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    Property initMsg As Byte() Implements dChannelReceive.initMsg
        Get
            Return Encoding.UTF8.GetBytes("")
        End Get
        Set(value As Byte())
            Throw New NotImplementedException()
        End Set
    End Property

    Property initMsgString As String Implements dChannelReceive.initMsgString
        Get
            Return ""
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property enabled As Boolean Implements dChannelReceive.enabled
        Get
            Return True
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Private Property id1 As String Implements dChannelReceive.id
        Get
            Return CStr(0)
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Function Listen() As Boolean
        Try

            listener.Start()

        Catch ex As Exception

            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Each accepted client gets a delegate that raises this class's dataReceived, so all clients
    ''' feed one event. The loop can only be left through an exception, which is swallowed.
    ''' </summary>
    Public Sub ListenStart()
        Try

            listener.Start()
            While True
                Dim client As New tcpClientServer(listener.AcceptTcpClient(), port, New tcpClientServer.dataReceivedEventHandler(
                                Sub(data, length) RaiseEvent dataReceived(data, length)))
                connectedclients.Add(client)
            End While
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Blocks the caller until the listener is stopped, since ListenStart returns only then.
    ''' </summary>
    Public Sub connect() Implements dChannelReceive.connect
        ListenStart()
    End Sub

    Public Sub disconnect() Implements dChannelReceive.disconnect
        closeConnection()
    End Sub

    ''' <summary>
    ''' Duplicates are allowed. removeAcl removes only the first matching entry, as List.Remove
    ''' does.
    ''' </summary>
    Public Sub addACL(acl As accessList) Implements dChannelReceive.addACL
        _accessList.Add(acl)
    End Sub

    Public Sub removeAcl(acl As accessList) Implements dChannelReceive.removeAcl
        _accessList.Remove(acl)
    End Sub

    Public Sub send(data() As Byte) Implements dChannelReceive.send
        Throw New NotImplementedException()
    End Sub

End Class
