Imports System.Timers

''' <summary>
''' GPIO side of a unit: the Axia/Wheatstone ports and the replay of delayed AXIA/WS/EMBER commands
''' on the status pins. A status pin replays the control of the same value (AxiaStatus.Status =
''' AxiaControl.ControlType): pulse1..pulse10 as a 500 ms pulse, latch1..latch10 with their state.
''' </summary>
Partial Public Class TZDUnit
    Public ControlPorts As New List(Of AxiaControl)
    Public StatusPorts As New List(Of AxiaStatus)
    Public WSControlPorts As New List(Of WSControl)
    Public WSStatusPorts As New List(Of WSStatus)

    Public Event UpdateAxia(msg As String)
    Public Event UpdateWS(msg As String, server As String)
    Public Event UpdateEmber(id As Integer, control As Integer, val As Object)

    Private Const PulseMilliseconds As Integer = 500

    ''' <summary>Re-sends the snake mode (SRCA) of every control port that has one to the Axia node.</summary>
    Public Sub UpdateSnakeModeGPO()
        For Each c In ControlPorts.ToArray
            If c.snakeMode <> "" Then RaiseEvent UpdateAxia("CFG GPO " & c._port & " SRCA:""" & c.snakeMode & """" & vbCrLf)
        Next
    End Sub

    ''' <summary>The service's Wheatstone blade group with this guid, or Nothing.</summary>
    Friend Function FindWSServerGroup(server As String) As WSServerGroup
        If parent Is Nothing Then Return Nothing
        Return parent.wsServerGroup.Find(Function(x) String.Equals(x._guid, server, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Runs a due AXIA, WS or EMBER command: every status pin whose Status equals the control is
    ''' set on Axia (GPI line), Wheatstone (SLIO) and Ember+. Axia and Ember carry 76 (L, active)
    ''' or 72 (H, inactive), Wheatstone a Boolean.
    ''' </summary>
    Friend Sub ExecuteGpioCommand(command As CommandList)
        Dim control As Integer
        Dim active As Boolean
        Select Case command.datatype
            Case CommandList.CommandType.AXIA
                control = CInt(command.data.axiacontrol)
                active = CInt(command.data.type) = 76
            Case CommandList.CommandType.WS
                control = CInt(command.data.wscontrol)
                active = CBool(command.data.type)
            Case Else
                control = CInt(command.data.emberpluscontrol)
                active = CInt(command.data.type) = 76
        End Select
        If control = AxiaControl.ControlType.none Then Exit Sub
        Dim pulse As Boolean = control <= AxiaControl.ControlType.pulse10
        SetStatus(control, active Or pulse, pulse)
    End Sub

    Private Sub SetStatus(status As Integer, active As Boolean, pulse As Boolean)
        For Each p In StatusPorts.ToArray
            Dim pins As Char() = "xxxxx".ToCharArray
            For pin = 1 To 5
                If p.PinStatus(pin) = status Then
                    pins(pin - 1) = If(active, "l"c, "h"c)
                    If pulse Then StartRelease(New GPIOTimer(p._port, pin), AddressOf ReleaseAxiaPin)
                End If
            Next
            If New String(pins) <> "xxxxx" Then RaiseEvent UpdateAxia("GPI " & p._port & " " & New String(pins) & vbCrLf)
        Next
        For Each w In WSStatusPorts.FindAll(Function(x) x.type = status)
            RaiseEvent UpdateWS(SlioText(w._port, active), w.Server)
            If pulse Then StartRelease(New WSGPIOTimer(w), AddressOf ReleaseWSPort)
        Next
        RaiseEvent UpdateEmber(playerid, status, active)
        If pulse Then StartRelease(New PulseGPIOTimer(CType(status, AxiaControl.ControlType)), AddressOf ReleaseEmber)
    End Sub

    Private Shared Function SlioText(port As Integer, active As Boolean) As String
        Return "<SLIO:" & port & "|LVL:" & If(active, "1", "0") & ">" & vbCrLf
    End Function

    Private Shared Sub StartRelease(t As Timer, handler As ElapsedEventHandler)
        t.Interval = PulseMilliseconds
        t.AutoReset = False
        AddHandler t.Elapsed, handler
        t.Start()
    End Sub

    Private Sub ReleaseAxiaPin(sender As Object, e As ElapsedEventArgs)
        Dim t As GPIOTimer = sender
        t.Dispose()
        RaiseEvent UpdateAxia("GPI " & t.port & " " & "xxxxx".Remove(t.pin - 1, 1).Insert(t.pin - 1, "h") & vbCrLf)
    End Sub

    Private Sub ReleaseWSPort(sender As Object, e As ElapsedEventArgs)
        Dim t As WSGPIOTimer = sender
        t.Dispose()
        RaiseEvent UpdateWS(SlioText(t.status._port, False), t.status.Server)
    End Sub

    Private Sub ReleaseEmber(sender As Object, e As ElapsedEventArgs)
        Dim t As PulseGPIOTimer = sender
        t.Dispose()
        RaiseEvent UpdateEmber(playerid, CInt(t.control), False)
    End Sub
End Class
