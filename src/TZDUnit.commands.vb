''' <summary>
''' The unit's command list (data and control events replayed after the delay) and its data
''' ports: the dataChannels of DelayUnit/dataPorts and the TCP data servers of TcpDataControlPort.
''' </summary>
Partial Public Class TZDUnit
    Public dataPortList As New List(Of dataChannel)
    Public _tcpDataServerPort As New List(Of Integer)
    Public _tcpServerDataList As New List(Of tcpServerData)
    ''' <summary>Pending commands in arrival order; every access holds SyncLock commandQueue.</summary>
    Friend ReadOnly commandQueue As New List(Of CommandList)

    ''' <summary>
    ''' Queues data to be replayed when the unit's delay (whole seconds) has passed. Called from
    ''' socket threads. Dropped while the unit is disabled.
    ''' </summary>
    Public Sub AddCommand(data As Object, type As CommandList.CommandType, returnhandle As Object)
        If IsDisabled Then Exit Sub
        Dim cmd As New CommandList(type, data, returnhandle, GetDelayTime())
        SyncLock commandQueue
            commandQueue.Add(cmd)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs and removes every due command, oldest first. Called every 50 ms by
    ''' threadedCommandList; never throws.
    ''' </summary>
    Public Sub CheckCommandList()
        Dim due As List(Of CommandList)
        Try
            Dim now As Date = Date.UtcNow
            SyncLock commandQueue
                due = commandQueue.FindAll(Function(c) c.scheduledutctime <= now)
                If due.Count = 0 Then Exit Sub
                commandQueue.RemoveAll(Function(c) c.scheduledutctime <= now)
            End SyncLock
        Catch
            Exit Sub
        End Try
        For Each cmd As CommandList In due
            Try
                RunCommand(cmd)
            Catch
            End Try
        Next
    End Sub

    Private Sub RunCommand(cmd As CommandList)
        Select Case cmd.datatype
            Case CommandList.CommandType.TCP
                ' To the other clients of the same unit TCP data port (the client registry is
                ' shared by every unit and port).
                Dim origin As tcpControlData = cmd.returnhandle
                Dim targets As List(Of tcpControlData)
                SyncLock tcpControlData.AllConnectedClientList
                    targets = tcpControlData.AllConnectedClientList.FindAll(Function(x) x.TZDUnit Is Me AndAlso x.port = origin.port AndAlso x.whoConnected <> cmd.data.sender)
                End SyncLock
                targets.ForEach(Sub(x) x.SendBinary(cmd.data.data, cmd.data.length))
            Case CommandList.CommandType.UDP
                cmd.returnhandle.SendBinary(cmd.data.data, cmd.data.length)
            Case CommandList.CommandType.DATACLIENT
                CType(cmd.returnhandle, dataChannel).sendMsg(cmd.data.data)
            Case CommandList.CommandType.TZD
                ApplyDstOffset(CStr(cmd.data.offset))
            Case CommandList.CommandType.AXIA, CommandList.CommandType.WS, CommandList.CommandType.EMBER
                ExecuteGpioCommand(cmd)
        End Select
    End Sub

    ''' <summary>Asks the service to write Settings.xml (the SaveSettings event).</summary>
    Public Sub SaveSetting()
        RaiseEvent SaveSettings()
    End Sub

    Public Function GetTcpDataPorts() As List(Of tcpServerData)
        Return _tcpServerDataList
    End Function

    ''' <summary>
    ''' Opens a unit TCP data server on port. False if this unit already has it or the port
    ''' cannot be bound.
    ''' </summary>
    Public Function AddTcpDataPort(port As Integer, guid As String) As Boolean
        SyncLock _tcpServerDataList
            If _tcpServerDataList.Exists(Function(x) x.Port = port) Then Return False
            Dim server As New tcpServerData(port, Me, guid)
            If Not server.Listen() Then Return False
            server.ListenStart()
            _tcpServerDataList.Add(server)
            If Not _tcpDataServerPort.Contains(port) Then _tcpDataServerPort.Add(port)
        End SyncLock
        Return True
    End Function

    Public Function DeleteTcpDataPort(port As Integer) As Boolean
        SyncLock _tcpServerDataList
            Dim server As tcpServerData = _tcpServerDataList.Find(Function(x) x.Port = port)
            If server Is Nothing Then Return False
            Try
                server.StopListening()
            Catch
            End Try
            _tcpServerDataList.Remove(server)
            _tcpDataServerPort.Remove(port)
        End SyncLock
        StopDataClients(Function(x) x.TZDUnit Is Me AndAlso x.port = port)
        Return True
    End Function

    ''' <summary>A unit keeps no TCP control ports of its own, so none is ever found.</summary>
    Public Function DeleteTcpControlPort(port As Integer) As Boolean
        Return False
    End Function

    ''' <summary>A controlid not used in channels: one above the highest, 1 for an empty list.</summary>
    Public Function GetNextIDUDP(channels As List(Of dataChannel)) As Integer
        Dim highest As Integer = 0
        For Each channel As dataChannel In channels
            highest = Math.Max(highest, channel.controlid)
        Next
        Return highest + 1
    End Function

    ''' <summary>StartLoad: starts each data channel's receiver and the unit TCP data servers.</summary>
    Friend Sub StartDataPorts()
        ' Only the receivers: the senders connected when the loader added them. A receiver's
        ' connect may block (the tcp listener loop), so each runs on the channel's rxThread.
        For Each channel As dataChannel In dataPortList
            If channel.receiver Is Nothing Then Continue For
            Dim receiver As dChannelReceive = channel.receiver
            channel.rxThread = New Threading.Thread(Sub()
                                                        Try
                                                            receiver.connect()
                                                        Catch
                                                        End Try
                                                    End Sub) With {.IsBackground = True}
            channel.rxThread.Start()
        Next
        For Each port As Integer In _tcpDataServerPort.ToArray()
            If Not AddTcpDataPort(port, Nothing) Then log?.Error("Delay Unit " & playerid & " TCP data port " & port & " could not be opened")
        Next
    End Sub

    ''' <summary>StopTZDUnit: closes the data channels and TCP data servers, drops pending commands.</summary>
    Friend Sub StopDataPorts()
        For Each channel As dataChannel In dataPortList
            Try
                channel.close()
            Catch
            End Try
        Next
        SyncLock _tcpServerDataList
            For Each server As tcpServerData In _tcpServerDataList
                Try
                    server.StopListening()
                Catch
                End Try
            Next
            _tcpServerDataList.Clear()
        End SyncLock
        StopDataClients(Function(x) x.TZDUnit Is Me)
        SyncLock commandQueue
            commandQueue.Clear()
        End SyncLock
    End Sub

    ''' <summary>Closes the accepted TCP data clients that match; they would otherwise keep relaying through this unit.</summary>
    Private Sub StopDataClients(match As Predicate(Of tcpControlData))
        Dim clients As List(Of tcpControlData)
        SyncLock tcpControlData.AllConnectedClientList
            clients = tcpControlData.AllConnectedClientList.FindAll(match)
            tcpControlData.AllConnectedClientList.RemoveAll(match)
        End SyncLock
        clients.ForEach(Sub(x) x.stop_server())
    End Sub
End Class
