Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Outgoing TCP link with events (Axia LWRP, Wheatstone blades, tcpDataClient and
''' tcpDataClientSend). Connect is non-blocking and may be called again on the same instance
''' after a drop or an error; Disconnect closes without raising any event. Received bytes are
''' raised as UTF-8 text, one chunk per read.
''' </summary>
Public Class TCPConnection
    Implements IDisposable

    Private ReadOnly _address As String
    Private ReadOnly _port As Integer
    Private ReadOnly sync As New Object
    Private client As TcpClient
    Private stream As NetworkStream
    ' Bumped by every Connect and Disconnect, so callbacks of an older socket stay silent.
    Private generation As Integer
    Private connecting As Boolean
    Private _connected As Boolean

    Public Event Connected(sender As TCPConnection)
    Public Event Disconnected(sender As TCPConnection)
    Public Event SockError(message As String, sender As TCPConnection)
    Public Event DataReceived(sender As TCPConnection, Data As String, BytesReceived As Long)

    Public Sub New(address As String, port As Integer)
        _address = address
        _port = port
    End Sub

    Public ReadOnly Property address As String
        Get
            Return _address
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _connected
        End Get
    End Property

    ''' <summary>Starts connecting; ignored while a connect is pending or the link is up.</summary>
    Public Sub Connect()
        Dim gen As Integer
        Dim c As TcpClient
        SyncLock sync
            If connecting OrElse _connected Then Exit Sub
            connecting = True
            generation += 1
            gen = generation
            CloseSocket()
            client = New TcpClient()
            c = client
        End SyncLock
        Try
            c.BeginConnect(_address, _port, Sub(ar) ConnectDone(ar, c, gen), Nothing)
        Catch ex As Exception
            Fail(gen, ex.Message)
        End Try
    End Sub

    Private Sub ConnectDone(ar As IAsyncResult, c As TcpClient, gen As Integer)
        Dim buffer(8191) As Byte
        Dim decoder As Decoder = Encoding.UTF8.GetDecoder()
        Try
            c.EndConnect(ar)
            SyncLock sync
                If gen <> generation Then
                    c.Close()
                    Exit Sub
                End If
                stream = c.GetStream()
                connecting = False
                _connected = True
            End SyncLock
        Catch ex As Exception
            Fail(gen, ex.Message)
            Exit Sub
        End Try
        Notify(Sub() RaiseEvent Connected(Me))
        BeginRead(c, gen, buffer, decoder)
    End Sub

    Private Sub BeginRead(c As TcpClient, gen As Integer, buffer As Byte(), decoder As Decoder)
        Try
            c.GetStream().BeginRead(buffer, 0, buffer.Length, Sub(ar) ReadDone(ar, c, gen, buffer, decoder), Nothing)
        Catch ex As Exception
            Fail(gen, ex.Message)
        End Try
    End Sub

    Private Sub ReadDone(ar As IAsyncResult, c As TcpClient, gen As Integer, buffer As Byte(), decoder As Decoder)
        Dim count As Integer
        Try
            count = c.GetStream().EndRead(ar)
        Catch ex As Exception
            Fail(gen, ex.Message)
            Exit Sub
        End Try
        If count = 0 Then
            SyncLock sync
                If gen <> generation Then Exit Sub
                _connected = False
                CloseSocket()
            End SyncLock
            Notify(Sub() RaiseEvent Disconnected(Me))
            Exit Sub
        End If
        If gen <> generation Then Exit Sub
        Dim chars(decoder.GetCharCount(buffer, 0, count) - 1) As Char
        decoder.GetChars(buffer, 0, count, chars, 0)
        Notify(Sub() RaiseEvent DataReceived(Me, New String(chars), count))
        BeginRead(c, gen, buffer, decoder)
    End Sub

    ''' <summary>Closes the socket of generation gen and raises SockError, unless it is stale.</summary>
    Private Sub Fail(gen As Integer, message As String)
        SyncLock sync
            If gen <> generation Then Exit Sub
            connecting = False
            _connected = False
            CloseSocket()
        End SyncLock
        Notify(Sub() RaiseEvent SockError(message, Me))
    End Sub

    ''' <summary>Raises an event on an I/O thread, where a handler that throws would end the process.</summary>
    Private Shared Sub Notify(raise As Action)
        Try
            raise()
        Catch
        End Try
    End Sub

    Private Sub CloseSocket()
        Try
            If client IsNot Nothing Then client.Close()
        Catch
        End Try
        client = Nothing
        stream = Nothing
    End Sub

    ''' <summary>Sends the text as ASCII. Nothing happens while disconnected.</summary>
    Public Sub SendData(data As String)
        If data Is Nothing Then Exit Sub
        SendData(Encoding.ASCII.GetBytes(data))
    End Sub

    ''' <summary>Sends the bytes. Nothing happens while disconnected or for Nothing.</summary>
    Public Sub SendData(data As Byte())
        If data Is Nothing OrElse data.Length = 0 Then Exit Sub
        Dim gen As Integer
        Try
            SyncLock sync
                gen = generation
                If Not _connected OrElse stream Is Nothing Then Exit Sub
                stream.Write(data, 0, data.Length)
            End SyncLock
        Catch ex As Exception
            Fail(gen, ex.Message)
        End Try
    End Sub

    ''' <summary>Closes the link without raising events; later callbacks stay silent.</summary>
    Public Sub Disconnect()
        SyncLock sync
            generation += 1
            connecting = False
            _connected = False
            CloseSocket()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Disconnect()
    End Sub
End Class
