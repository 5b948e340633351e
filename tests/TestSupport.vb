Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' Pieces the test classes share: a free loopback port, and the mail settings OnStart gives the
''' service before any unit loads (SaveSettings writes from them).
''' </summary>
Public Module TestSupport

    Public Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Public Sub SetMailSettings(svc As TimeZoneDelay)
        GetType(TimeZoneDelay).GetField("mailsettings", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(svc, New EmailSettings With {.emailGroups = svc.mailGroups, .Server = New EmailServerSettings})
    End Sub

End Module
