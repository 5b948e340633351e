Option Compare Text
Imports System.Net, System.Net.Sockets, System.Text
Imports TimeZoneDelayService.Helpers
Imports log4net
Imports Newtonsoft.Json.Linq

''' <summary>
''' One instance serves one accepted TCP connection: it registers itself in the shared client
''' tables, reads newline-terminated text commands, runs them against the TZDUnit list and writes
''' plain-text replies back on the same socket.
''' </summary>
Public Class tcpControl

    ''' <summary>
    ''' Listeners on WebsocketSend receive JSON arrays built by Start and process_set_messages;
    ''' raiseWebRefresh is declared but not raised in this class.
    ''' </summary>
    Public Event raiseWebRefresh()
    Public Delegate Sub WebsocketSendEventHandler(ByVal str As String)
    ''' <summary>
    ''' Shared events, so a single handler hears every connection; the argument is the remote
    ''' endpoint string captured in the constructor.
    ''' </summary>
    Public Shared Event whocon(ByVal whoConnected As String)
    Public Shared Event whodiscon(ByVal whoDisconnected As String)
    Public Event WebsocketSend As WebsocketSendEventHandler

    ''' <summary>
    ''' Keyed by the remote endpoint string; Hashtable.Add throws on a key already present, so a
    ''' second live instance with the same endpoint string fails in the constructor.
    ''' </summary>
    Public Shared AllConnectedClients As New Hashtable
    ''' <summary>
    ''' Used as the lock object for both this list and AllConnectedClients, so every add, remove or
    ''' walk of either collection takes this one lock.
    ''' </summary>
    Public Shared AllConnectedClientList As List(Of tcpControl) = New List(Of tcpControl)
    ''' <summary>
    ''' The string instance is only used as a lock in ProcessMessage, so commands from every
    ''' connection run one at a time.
    ''' </summary>
    Public Shared wait_aSec As String = ""

    Dim _client As TcpClient
    Dim data As Byte()
    ''' <summary>
    ''' Holds the tail of the last read that had no CRLF yet, so a command split across two TCP
    ''' reads is joined before parsing.
    ''' </summary>
    Dim pending As String = ""
    Public messageReceived, whoDisconnected, whoConnected As String
    ''' <summary>
    ''' whologgedin is set by LOGIN and gates SET, ADD, DEL, SUB and UNSUB, but not GET; is_crlf
    ''' becomes True on the first non-empty line and is not reset here.
    ''' </summary>
    Public whologgedin, whologgedin_dst, whologgedin_src, is_crlf As Boolean

    ''' <summary>
    ''' These are properties rather than fields because broadcastmessage finds them by name through
    ''' GetProperty, which does not see fields.
    ''' </summary>
    Property subtoBuild() As Boolean = False
    Property subtoExit() As Boolean = False

    ''' <summary>
    ''' Unit lookups match the number after DELAY_ in a command against each unit's playerid.
    ''' </summary>
    Public TZDUnits As List(Of TZDUnit)

    Private _clientIP As String
    Public id As String
    Public port As Integer
    Public EPLicence As Licence
    Public datalogger, log As ILog
    ''' <summary>
    ''' Registers the new connection in both shared collections before Start runs, so the client
    ''' count Start reports includes this one.
    ''' </summary>
    Sub New(ByVal client As TcpClient, ByVal units As List(Of TZDUnit), ByVal port As Integer, ByVal log As ILog)
        id = Guid.NewGuid().ToString()
        Me.port = port
        Me.TZDUnits = units
        Me.log = log
        _client = client
        ' The "address:port" text of the peer becomes this connection's identity, used as the
        ' hashtable key and for matching on disconnect.
        _clientIP = client.Client.RemoteEndPoint.ToString
        SyncLock AllConnectedClientList
            tcpControl.AllConnectedClients.Add(_clientIP, Me)
            tcpControl.AllConnectedClientList.Add(Me)
        End SyncLock
        whoConnected = _clientIP
        whologgedin = False
    End Sub

    ''' <summary>
    ''' Must follow the constructor; it announces the client, then queues the first asynchronous
    ''' read, after which ReceiveMessage keeps re-queuing itself.
    ''' </summary>
    Sub Start()
        RaiseEvent whocon(Me.whoConnected)
        Dim ja As New JArray()
        ' The bdsControl value is a JSON string, not a nested object; with port 5000 and three
        ' clients its text is {"port":5000, ..., "connectedclients":3}.
        ja.Add(New JObject(New JProperty("bdsControl", "{""port"":" & port & ", ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & AllConnectedClientList.Count & "}")))
        RaiseEvent WebsocketSend(ja.ToString) 'send message before control login
        ' One buffer is reused for every read; that holds because the next BeginRead is queued
        ' only after the current bytes have been decoded.
        data = New Byte(_client.ReceiveBufferSize - 1) {}
        _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub

    ''' <summary>
    ''' Read callback: a zero-byte or failed read tears the connection down, otherwise the bytes are
    ''' split into lines, each line is processed, and another read is queued.
    ''' </summary>
    Sub ReceiveMessage(ByVal ar As IAsyncResult)
        Try
            If _client.Connected Then
                ' EndRead runs under the same stream lock that SendMessage and broadcastmessage
                ' take, so a reply write and a read completion never touch the stream together.
                Dim rec As Integer
                'All access to _client.GetStream() will be now protected on the _client.GetStream() object
                SyncLock (_client.GetStream())
                    Try
                        rec = _client.GetStream.EndRead(ar)
                    Catch ex As Exception
                        rec = 0 ' a reset connection is closed as the peer's close is
                    End Try
                End SyncLock
                ' Removal runs under the list lock after the stream lock has been released,
                ' keeping the list-then-stream order that broadcastmessage uses.
                If rec < 1 Then
                    _client.Close()
                    SyncLock AllConnectedClientList
                        AllConnectedClients.Remove(_clientIP)
                        whoDisconnected = _clientIP
                        For c = 0 To tcpControl.AllConnectedClientList.Count - 1
                            If tcpControl.AllConnectedClientList(c)._clientIP = _clientIP Then
                                tcpControl.AllConnectedClientList.RemoveAt(c)
                                Exit For
                            End If
                        Next
                    End SyncLock
                    ' Returning here queues no further read, so no more callbacks run for this
                    ' connection.
                    _clientIP = Nothing
                    RaiseEvent whodiscon(Me.whoDisconnected)
                    Exit Sub
                End If
                ' Only CRLF separates commands; a lone LF or CR inside a piece is stripped further
                ' down rather than splitting it. Example: pending "SE" plus "T
                ' DELAY_3.OFFSET=00:00:05\r\nGET" gives ["SET DELAY_3.OFFSET=00:00:05", "GET"],
                ' and "GET" is kept for the next read.
                Dim lines As String() = Split(pending & Encoding.UTF8.GetString(data, 0, rec), vbCrLf)
                ' A last line not yet ended (by CRLF or LF) waits for the read that ends it.
                pending = If(lines(lines.Length - 1).EndsWith(vbLf, StringComparison.Ordinal), "", lines(lines.Length - 1))
                ' Blanking the held-back piece makes it an empty line that ProcessMessage ignores,
                ' so it is not run twice.
                If pending <> "" Then lines(lines.Length - 1) = ""
                For Each line As String In lines
                    ' A piece that ended with a bare LF, which is the case the pending test lets
                    ' through, has it removed here before parsing.
                    line = line.Replace(vbCr, "")
                    line = line.Replace(vbLf, "")
                    If line <> "" Then
                        is_crlf = True
                    End If
                    Try
                        ' The local address is looked up for every line and an exception from it
                        ' or from ProcessMessage is swallowed so that the remaining lines still
                        ' run.
                        Dim localAddress As IPAddress = IPAddress.Parse(CType(_client.Client.LocalEndPoint(), System.Net.IPEndPoint).Address.ToString)
                        ProcessMessage(line, _clientIP, localAddress.ToString())
                    Catch ex As Exception
                    End Try
                Next

                ' Queued only while the client is still connected; any exception in this callback
                ' ends it with no new read queued.
                SyncLock (_client.GetStream())
                    If _client.Connected Then
                        _client.GetStream().BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                    End If
                End SyncLock
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes synchronously under the stream lock; Encoding.ASCII turns characters above 127 into
    ''' '?', and any write error is swallowed.
    ''' </summary>
    Public Sub SendMessage(ByVal message As String)
        Try
            SyncLock (_client.GetStream)
                Dim ns As NetworkStream = _client.GetStream
                Dim wrBuffer As Byte() = Encoding.ASCII.GetBytes(message)
                If _client.Connected Then
                    ns.Write(wrBuffer, 0, wrBuffer.Length)
                    ns.Flush()
                End If
            End SyncLock

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Closes every registered connection and raises whodiscon once per client with that client's
    ''' endpoint, then empties the list in one step after the loop, since removing inside the index
    ''' loop would shift it.
    ''' </summary>
    Public Sub purgeConnected4010Client()
        SyncLock AllConnectedClientList
            For c = 0 To tcpControl.AllConnectedClientList.Count - 1
                Dim device As tcpControl = tcpControl.AllConnectedClientList.Item(c)
                Try
                    device._client.Close()
                    tcpControl.AllConnectedClients.Remove(device._clientIP)
                    ' The endpoint is stored on the calling instance, not on the device being
                    ' closed, before the shared event is raised.
                    whoDisconnected = device._clientIP
                    RaiseEvent whodiscon(Me.whoDisconnected)
                Catch ex As Exception
                End Try
            Next
            tcpControl.AllConnectedClientList.Clear()
        End SyncLock
    End Sub


    ''' <summary>
    ''' Matches on the endpoint text rebuilt as ip &amp; ":" &amp; port, so the ip must be written
    ''' exactly as RemoteEndPoint.ToString wrote it; only the first match is closed.
    ''' </summary>
    Public Sub disconnectConnected4010Client(ByVal ip As String, ByVal port As String)
        SyncLock AllConnectedClientList
            For c = 0 To tcpControl.AllConnectedClientList.Count - 1
                Dim device As tcpControl = tcpControl.AllConnectedClientList.Item(c)
                ' Under Option Compare Text this equality test ignores case.
                If (device.whoConnected = ip & ":" & port) Then
                    device._client.Close()
                    tcpControl.AllConnectedClients.Remove(ip & ":" & port)
                    AllConnectedClientList.RemoveAt(c)
                    whoDisconnected = device._clientIP
                    RaiseEvent whodiscon(Me.whoDisconnected)
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' With subclass naming a Boolean property such as subtoBuild, only clients whose property is
    ''' True get the message; an empty name or a name that is not a property, such as the
    ''' whologgedin field, sends to every client.
    ''' </summary>
    Shared Sub broadcastmessage(ByVal msg As String, Optional ByVal subclass As String = "")
        SyncLock AllConnectedClientList
            For c = 0 To AllConnectedClientList.Count - 1
                Try
                    Dim device As tcpControl = AllConnectedClientList(c)
                    ' Lock order is list first, then each stream, the same order the disconnect
                    ' path keeps, and a failing client is skipped by the per-client Try.
                    SyncLock (device._client.GetStream)
                        If (subclass <> "") And (device.GetType().GetProperty(subclass) IsNot Nothing) Then
                            Dim logged_on As Boolean = device.GetType().GetProperty(subclass).GetValue(device)
                            If logged_on Then
                                Dim ns As NetworkStream = device._client.GetStream
                                Dim wrBuffer As Byte() = Encoding.ASCII.GetBytes(msg)
                                ns.Write(wrBuffer, 0, wrBuffer.Length)
                                ns.Flush()
                            End If
                        Else
                            Dim ns As NetworkStream = device._client.GetStream
                            Dim wrBuffer As Byte() = Encoding.ASCII.GetBytes(msg)
                            ns.Write(wrBuffer, 0, wrBuffer.Length)
                            ns.Flush()
                        End If
                    End SyncLock
                Catch ex As Exception
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Dispatches on the first space-separated word; Option Compare Text makes the keyword match
    ''' case-insensitive, so "set" is handled as SET.
    ''' </summary>
    Sub ProcessMessage(ByVal str As String, ByVal theIP As String, ByVal ip As String)
        Try
            Dim word As String() = Split(str, " ")
            ' Serialises commands across all connections, so unit changes and SaveSetting calls
            ' from two clients do not interleave.
            SyncLock (wait_aSec)
                If word(0) <> "" Then


                    ' Any LOGIN line logs the connection in, whatever follows the keyword; the
                    ' "user" branch sets the same flag again.
                    If word(0) = "LOGIN" Then
                        whologgedin = True
                        SendMessage("USER LOGGED IN" & vbCrLf)
                        If word.Count > 1 Then
                            If word(1) = "user" Then
                                whologgedin = True

                            End If

                        End If

                    ElseIf word(0) = "SET" Then
                        If whologgedin Then
                            If process_set_messages(str) = False Then
                                SendMessage("ERROR IN COMMAND" & vbCrLf)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If
                    ElseIf word(0) = "ADD" Then
                        If whologgedin Then
                            If process_add_messages(str) = False Then
                                SendMessage("ERROR IN COMMAND" & vbCrLf)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If
                    ElseIf word(0) = "DEL" Then
                        If whologgedin Then
                            If process_del_messages(str) = False Then
                                SendMessage("ERROR IN COMMAND" & vbCrLf)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If
                    ElseIf word(0) = "GET" Then
                        ' Compares the whole line, case-insensitively, so extra words or spaces
                        ' send it to process_get_messages instead.
                        If str = "GET TZDUNITS" Then
                            SendTZDUnits()
                        ElseIf process_get_messages(str) = False Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    ElseIf word(0) = "SUB" Then
                        If whologgedin Then
                            If process_sub_messages(str) = False Then
                                SendMessage("ERROR IN COMMAND" & vbCrLf)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If
                    ElseIf word(0) = "UNSUB" Then
                        If whologgedin Then
                            If process_unsub_messages(str) = False Then
                                SendMessage("ERROR IN COMMAND" & vbCrLf)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND" & vbCrLf)
                    End If



                End If

            End SyncLock

        Catch ex As Exception
            ' Exceptions thrown by the command handlers, such as a bad CInt or TimeSpan.Parse,
            ' become this reply; changes made before the throw stay in memory but SaveSetting is
            ' not reached.
            SendMessage("ERROR IN COMMAND" & vbCrLf)
        End Try
    End Sub


    ''' <summary>
    ''' Closes and unregisters this connection without raising whodiscon.
    ''' </summary>
    Public Sub stop_server()
        _client.Close()
        SyncLock AllConnectedClientList
            AllConnectedClients.Remove(_clientIP)
            AllConnectedClientList.Remove(Me)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns the unit whose playerid equals the text between "DELAY_" and the first "." in the
    ''' line, or Nothing when none matches.
    ''' </summary>
    Private Function GetTZDUnit(str As String) As TZDUnit
        ' Mid is 1-based, so start IndexOf+7 is the first character after "DELAY_". For "SET
        ' DELAY_3.OFFSET=1": "DELAY_" is at 4 and "." at 11, giving Mid(str, 11, 1) = "3".
        Dim unit_no As String = Mid(str, str.IndexOf("DELAY_") + 7, str.IndexOf(".") - (str.IndexOf("DELAY_") + 6))
        Try
            Dim unit As TZDUnit = TZDUnits.Find(Function(x) x.playerid = unit_no)
            If (Not unit Is Nothing) Then
                Return unit
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes control or data ports listed after the = sign, answering one STATUS line per port,
    ''' and saves the unit when a known key was given.
    ''' </summary>
    Private Function process_del_messages(str As String) As Boolean
        Dim process_messages As Boolean = False
        Dim getstr As String

        Dim unit As TZDUnit = GetTZDUnit(str)
        If unit Is Nothing Then
            Return False
        End If
        ' Replace is case-sensitive, so only an upper-case prefix carrying the unit's exact
        ' playerid is removed before the key is read.
        getstr = str.Replace("DEL DELAY_" & unit.playerid & ".", "").Trim
        ' The key is the text before the first "=", or the whole remainder when there is none.
        ' Example: "TCPCONTROLPORT=5001, 5002" gives key TCPCONTROLPORT.
        Dim del_message As String = If(getstr.Contains("="), Left(getstr, getstr.IndexOf("=")).Trim(), getstr)

        If del_message = "TCPCONTROLPORT" Then
            ' The value is split on commas and each entry trimmed before CInt; a non-numeric entry
            ' throws, and ports already handled keep their change.
            Dim ports() As String = Split(GetSetState(getstr, "TCPCONTROLPORT"), ",")
            For i As Integer = 0 To ports.Count - 1
                If unit.DeleteTcpControlPort(CInt(ports(i).Trim())) Then
                    SendMessage("STATUS TCPCONTROLPORT " & ports(i) & " DELETED" & vbCrLf)
                Else
                    SendMessage("STATUS TCPCONTROLPORT " & ports(i) & " DEL FAILED" & vbCrLf)
                End If
            Next
            ' Set even when every port failed, so the unit is saved and no ERROR line follows the
            ' per-port FAILED replies.
            process_messages = True
        ElseIf del_message = "TCPDATAPORT" Then
            Dim ports() As String = Split(GetSetState(getstr, "TCPDATAPORT"), ",")
            For i As Integer = 0 To ports.Count - 1
                If unit.DeleteTcpDataPort(CInt(ports(i).Trim())) Then
                    SendMessage("STATUS TCPDATAPORT " & ports(i) & " DELETED" & vbCrLf)
                Else
                    SendMessage("STATUS TCPDATAPORT " & ports(i) & " DEL FAILED" & vbCrLf)
                End If
            Next
            process_messages = True
        ElseIf del_message = "UDPDATAPORT" Then

        End If

        ' A key with no branch, including UDPDATAPORT, leaves this False, and ProcessMessage then
        ' replies ERROR IN COMMAND.
        If process_messages Then
            unit.SaveSetting()

            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Adds the listed TCP data ports one by one, with a STATUS line per port, then saves the unit;
    ''' only TCPDATAPORT is acted on.
    ''' </summary>
    Private Function process_add_messages(str As String) As Boolean
        Dim process_messages As Boolean = False
        Dim getstr As String
        Dim unit As TZDUnit = GetTZDUnit(str)
        If unit Is Nothing Then
            Return False
        End If
        getstr = str.Replace("ADD DELAY_" & unit.playerid & ".", "").Trim
        Dim add_message As String = If(getstr.Contains("="), Left(getstr, getstr.IndexOf("=")).Trim(), getstr)
        If add_message = "TCPDATAPORT" Then
            Dim ports() As String = Split(GetSetState(getstr, "TCPDATAPORT"), ",")
            For i As Integer = 0 To ports.Count - 1
                ' The echoed port keeps the spacing it had in the command, while the parsed value
                ' is trimmed.
                If unit.AddTcpDataPort(CInt(ports(i).Trim()), Nothing) Then
                    SendMessage("STATUS TCPDATAPORT " & ports(i) & " ADDED" & vbCrLf)
                Else
                    SendMessage("STATUS TCPDATAPORT " & ports(i) & " FAILED" & vbCrLf)
                End If
            Next
            process_messages = True
        ElseIf add_message = "UDPDATAPORT" Then

        End If

        If process_messages Then
            unit.SaveSetting()
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Each comma-separated item is an independent setting, applied in order; the DELAY_ prefix is
    ''' removed once from the whole line, so later items are written without it.
    ''' </summary>
    Private Function process_set_messages(str As String) As Boolean
        Dim process_messages As Boolean = False

        Dim unit As TZDUnit = GetTZDUnit(str)
        If unit Is Nothing Then
            Return False
        End If
        ' Example: "SET DELAY_3.OFFSET=00:00:05,DATAPORT.2.ENABLE=TRUE" yields the items
        ' "OFFSET=00:00:05" and "DATAPORT.2.ENABLE=TRUE".
        Dim datacommands As String() = Split(str.Replace("SET DELAY_" & unit.playerid & ".", "").Trim, ",")
        Dim redundantstr As String() = New String(datacommands.Count) {}
        For element As Integer = 0 To datacommands.Count - 1
            Dim setmessage As String = If(datacommands(element).Contains("="), Left(datacommands(element), datacommands(element).IndexOf("=")).Trim(), datacommands(element))
            If setmessage = "OFFSET" Then

                ' TimeSpan.Parse takes text such as 00:00:05; malformed text throws, and items
                ' already applied are neither saved nor reported.
                unit.DelayTime = TimeSpan.Parse(GetSetState(datacommands(element), "OFFSET"))
                process_messages = True
            ElseIf setmessage = "DELAYCONTROL" Then


            ElseIf datacommands(element).Contains("DATAPORT.") Then
                ' Sender form: "DATAPORT.2.TX.7.ENABLE=TRUE" splits to parts(1)=2, the channel
                ' controlid, and parts(3)=7, the sender ctlid.
                If datacommands(element).Contains(".TX.") Then
                    Dim parts() As String = datacommands(element).Split(".")
                    Dim enableState As String = GetSetState(datacommands(element), "ENABLE")
                    Dim dChannel As dataChannel = unit.dataPortList.Find(Function(x) x.controlid = CInt(parts(1)))
                    If Not dChannel Is Nothing Then
                        ' A value containing "&" is exclusive: TRUE& enables the named sender and
                        ' disables every other sender of the channel, FALSE& does the opposite;
                        ' with neither word, nothing changes.
                        If enableState.Contains("&") Then
                            For index2 As Integer = 0 To dChannel.senders.Count - 1
                                If enableState.Contains("TRUE") Then
                                    If dChannel.senders(index2).ctlid = CInt(parts(3)) Then
                                        dChannel.senders(index2).enabled = True
                                    Else
                                        dChannel.senders(index2).enabled = False
                                    End If
                                    process_messages = True
                                ElseIf enableState.Contains("FALSE") Then
                                    If dChannel.senders(index2).ctlid = CInt(parts(3)) Then
                                        dChannel.senders(index2).enabled = False
                                    Else
                                        dChannel.senders(index2).enabled = True
                                    End If
                                    process_messages = True
                                End If
                            Next

                        Else
                            ' FindAll returns an empty list rather than Nothing, so an unknown
                            ' sender id still counts as processed.
                            Dim customSender As List(Of dChannelSend) = dChannel.senders.FindAll(Function(x) x.ctlid = CInt(parts(3)))
                            If Not customSender Is Nothing Then
                                ' The string is converted to Boolean by VB's implicit conversion,
                                ' so TRUE or FALSE in any case works, and text that is neither
                                ' those nor a number throws.
                                customSender.ForEach(Sub(x) x.enabled = enableState)
                                process_messages = True
                            End If
                        End If
                    End If
                Else
                    ' Channel form: "DATAPORT.2.ENABLE=TRUE" gives parts(1)=2 as the controlid;
                    ' the "&" rule and conversion are the same as for senders.
                    Dim parts() As String = datacommands(element).Split(".")
                    Dim enableState As String = GetSetState(datacommands(element), "ENABLE")
                    If enableState.Contains("&") Then
                        For index2 As Integer = 0 To unit.dataPortList.Count - 1
                            If enableState.Contains("TRUE") Then
                                If unit.dataPortList(index2).controlid = Int(parts(1)) Then
                                    unit.dataPortList(index2).enabled = True
                                Else
                                    unit.dataPortList(index2).enabled = False
                                End If
                                process_messages = True
                            ElseIf enableState.Contains("FALSE") Then
                                If unit.dataPortList(index2).controlid = Int(parts(1)) Then
                                    unit.dataPortList(index2).enabled = False
                                Else
                                    unit.dataPortList(index2).enabled = True
                                End If
                                process_messages = True
                            End If
                        Next
                    Else
                        ' As with senders, no match still leaves process_messages True, so the
                        ' unit is saved and websocket listeners are told to refresh.
                        Dim customreceiver As List(Of dataChannel) = unit.dataPortList.FindAll(Function(x) x.controlid = CInt(parts(1)))
                        If Not customreceiver Is Nothing Then
                            customreceiver.ForEach(Sub(x) x.enabled = enableState)
                            process_messages = True
                        End If
                    End If

                End If

            End If

        Next
        ' One save and one refreshsettings push cover the whole line, however many items changed.
        If process_messages Then
            unit.SaveSetting()
            Dim ja As New JArray()
            ja.Add(New JObject(New JProperty("refreshsettings", "{""status"":""refreshsettings""}")))
            RaiseEvent WebsocketSend(ja.ToString)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reply for an empty unit list is "STATUS", CRLF, "BEGIN", CRLF, "END", CRLF; each unit adds
    ''' one "ID=… NAME=…" line between them.
    ''' </summary>
    Private Function SendTZDUnits()
        Dim units As String
        units = vbCrLf & "BEGIN" & vbCrLf
        For unitcounter As Integer = 0 To TZDUnits.Count - 1
            units = units & "ID=" & TZDUnits(unitcounter).playerid & " NAME=" & TZDUnits(unitcounter).TZDUnitName & vbCrLf
        Next
        units = units & "END"
        SendMessage("STATUS" & units & vbCrLf)
    End Function
    ''' <summary>
    ''' Only OFFSET is answered; unknown keys are skipped, and when none is known no reply is sent
    ''' here and the caller answers ERROR IN COMMAND.
    ''' </summary>
    Private Function process_get_messages(str As String) As Boolean
        Dim process_messages As Boolean = False

        Dim unit As TZDUnit = GetTZDUnit(str)
        If unit Is Nothing Then
            Return False
        End If
        Dim datacommands As String() = Split(str.Replace("GET DELAY_" & unit.playerid & ".", "").Trim, ",")


        ' Has one slot per item plus one; each slot stays Nothing unless its item is recognised,
        ' and Nothing compares equal to "" in the join below.
        Dim redundantstr As String() = New String(datacommands.Count) {}

        For element As Integer = 0 To datacommands.Count - 1
            ' Example: "GET DELAY_3.OFFSET" replies "STATUS DELAY_3.OFFSET=00:00:05" for a
            ' five-second delay.
            If datacommands(element).Trim = "OFFSET" Then
                redundantstr(element) = "OFFSET=" & unit.DelayTime.ToString()
                process_messages = True
            End If
        Next
        Dim realstring As String = ""
        If datacommands.Count > 0 Then
            For y As Integer = 0 To datacommands.Count - 1
                ' Recognised answers are joined with commas in command order and upper-cased.
                If redundantstr(y) <> "" Then
                    If realstring = "" Then
                        realstring = redundantstr(y).ToUpper

                    Else
                        realstring = realstring & "," & redundantstr(y).ToUpper
                    End If

                End If

            Next
        End If
        If realstring <> "" Then
            SendMessage("STATUS DELAY_" & unit.playerid & "." & realstring & vbCrLf)

        End If
        ' Login is not required for this path, since the GET branch in ProcessMessage does not
        ' test whologgedin.
        If process_messages Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets this connection's subtoBuild and subtoExit flags; the unit is only checked to exist and
    ''' echoed, so the flags belong to the connection, not to a unit.
    ''' </summary>
    Private Function process_sub_messages(str As String) As Boolean
        Dim process_messages As Boolean = False

        Dim unit As TZDUnit = GetTZDUnit(str)
        If unit Is Nothing Then
            Return False
        End If
        Dim datacommands As String() = Split(str.Replace("SUB DELAY_" & unit.playerid & ".", "").Trim, ",")


        Dim redundantstr As String() = New String(datacommands.Count) {}

        For element As Integer = 0 To datacommands.Count - 1
            ' Select Case also follows Option Compare Text, so "build" matches; the item is
            ' trimmed, but text such as "BUILD=TRUE" is not recognised.
            Select Case datacommands(element).Trim
                Case "BUILD"
                    subtoBuild = True
                    redundantstr(element) = "BUILD=TRUE"
                    process_messages = True
                Case "EXIT"
                    subtoExit = True
                    redundantstr(element) = "EXIT=TRUE"
                    process_messages = True
            End Select
        Next
        Dim realstring As String = ""
        If datacommands.Count > 0 Then
            For y As Integer = 0 To datacommands.Count - 1
                If redundantstr(y) <> "" Then
                    If realstring = "" Then
                        realstring = redundantstr(y).ToUpper

                    Else
                        realstring = realstring & "," & redundantstr(y).ToUpper
                    End If

                End If

            Next
        End If
        If realstring <> "" Then
            ' Example: "SUB DELAY_3.BUILD,EXIT" is answered "SUB DELAY_3.BUILD=TRUE,EXIT=TRUE".
            SendMessage("SUB DELAY_" & unit.playerid & "." & realstring & vbCrLf)

        End If
        If process_messages Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Mirror of process_sub_messages that clears the same two flags.
    ''' </summary>
    Private Function process_unsub_messages(str As String) As Boolean
        Dim process_messages As Boolean = False

        Dim unit As TZDUnit = GetTZDUnit(str)
        If unit Is Nothing Then
            Return False
        End If
        Dim datacommands As String() = Split(str.Replace("UNSUB DELAY_" & unit.playerid & ".", "").Trim, ",")


        Dim redundantstr As String() = New String(datacommands.Count) {}

        For element As Integer = 0 To datacommands.Count - 1
            Select Case datacommands(element).Trim
                Case "BUILD"
                    subtoBuild = False
                    redundantstr(element) = "BUILD=FALSE"
                    process_messages = True
                Case "EXIT"
                    subtoExit = False
                    redundantstr(element) = "EXIT=FALSE"
                    process_messages = True
            End Select
        Next
        Dim realstring As String = ""
        If datacommands.Count > 0 Then
            For y As Integer = 0 To datacommands.Count - 1
                If redundantstr(y) <> "" Then
                    If realstring = "" Then
                        realstring = redundantstr(y).ToUpper

                    Else
                        realstring = realstring & "," & redundantstr(y).ToUpper
                    End If

                End If

            Next
        End If
        If realstring <> "" Then
            ' The reply starts with SUB too; only the FALSE values set it apart from a subscribe
            ' reply.
            SendMessage("SUB DELAY_" & unit.playerid & "." & realstring & vbCrLf)

        End If
        If process_messages Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
