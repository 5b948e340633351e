Imports System.Net.Sockets
Imports EmberLib.Glow

''' <summary>
''' One Ember+ consumer connected to the GlowListener: its socket and the status leaves it has
''' subscribed to. The EmberLib stand-in has no S101/BER codec, so Read decodes nothing and Write
''' sends nothing; a decoded root goes to Receive, which hands it to the client's RegistryProvider.
''' </summary>
Public Class EmberClient
    Implements IDisposable

    Public Property Socket As Socket
    Public subscribedlist As New List(Of SubscribedLeaf)
    ''' <summary>The last root written to this client (nothing is encoded onto the wire).</summary>
    Public LastWritten As GlowContainer

    Public Event GlowReceived(client As EmberClient, glow As GlowContainer)

    Private ReadOnly _writeLock As New Object

    Public Sub New(socket As Socket)
        Me.Socket = socket
    End Sub

    ''' <summary>Bytes from the consumer; without a decoder they are dropped.</summary>
    Public Sub Read(buf() As Byte, count As Integer)
    End Sub

    ''' <summary>A decoded Glow root from the consumer.</summary>
    Public Sub Receive(glow As GlowContainer)
        RaiseEvent GlowReceived(Me, glow)
    End Sub

    Public Sub Write(glow As GlowContainer)
        SyncLock _writeLock
            LastWritten = glow
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Socket?.Close()
        Catch ex As Exception
        End Try
    End Sub
End Class
