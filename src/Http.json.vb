Imports System.Collections.Generic
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports System.Text
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.IO
Imports System.IO.Ports
Imports System.Security.Cryptography
Imports System.Math
Imports System.ComponentModel
Imports NAudio
Imports NAudio.CoreAudioApi
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports log4net
Imports log4net.Layout
Imports log4net.Core
Imports Newtonsoft.Json.Linq
Imports System.Xml
Imports System.Xml.Serialization
Imports NAudio.Wave.SampleProviders
Imports LiteDB
Imports ccsAsio

Partial Public Class Http

    ''' <summary>
    ''' The delay units that every builder below walks in list order. Index positions in the output
    ''' follow this list, not playerid.
    ''' </summary>
    Public TZDUnit As List(Of TZDUnit)
    Public isLicenced As Boolean
    Public port As Integer
    Public EmailServerSettings As EmailSettings
    Public EPLicence As Licence
    <JsonIgnore>
    Public sortingoptions As TimeZoneDelay
    Public axiagpio As AxiaGPIO
    ''' <summary>
    ''' Only IsSecure is read here, to report useSSL in the WebsocketPort item.
    ''' </summary>
    Private httpsv As WebSocketSharp.Server.HttpServer
    Public cssTheme As bootstrapTheme

    ''' <summary>
    ''' Returns a JSON array in which every element is an object with one property, so the page
    ''' finds each section by name. Many values are JSON text stored as strings, either from
    ''' JsonConvert.SerializeObject or built by hand, and must be parsed again on the client.
    ''' </summary>
    Private Function buildJsonArray_settings() As String
        Dim returnVal As String = ""
        Dim mainItem As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray

        Dim waveinarray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
        Dim waveoutarray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
        Dim emailgroupsArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
        Dim emailSettingsArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
        Dim WSbladesArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray

        ' A one-element array holding the mail server settings.
        emailSettingsArray.Add(New JObject(New JProperty("auth", EmailServerSettings.Server.auth),
                                           New JProperty("mailfrom", EmailServerSettings.Server.mailfrom),
                                           New JProperty("audioSend", EmailServerSettings.Server.sendAudio),
                                           New JProperty("server", EmailServerSettings.Server.server),
                                           New JProperty("serverport", EmailServerSettings.Server.port),
                                           New JProperty("user", EmailServerSettings.Server.user)
                                           ))

        For x As Integer = 0 To EmailServerSettings.emailGroups.Count - 1
            emailgroupsArray.Add(New JObject(New JProperty("ID", EmailServerSettings.emailGroups(x)._guid),
                                               New JProperty("Name", EmailServerSettings.emailGroups(x).groupname)
                                               ))
        Next

        ' The status is taken from each blade connection's IsConnected at the moment of the call.
        For Each wsdevice As KeyValuePair(Of WSServerGroup, TCPConnection) In sortingoptions.wheatstoneblades
            WSbladesArray.Add(New JObject(
                        New JProperty("guid", wsdevice.Key._guid),
                        New JProperty("name", wsdevice.Key.name),
                        New JProperty("address", wsdevice.Value.address),
                        New JProperty("sliocount", wsdevice.Key.sliocount),
                        New JProperty("model", wsdevice.Key.model),
                        New JProperty("version", wsdevice.Key.version),
                        New JProperty("status", If(wsdevice.Value.IsConnected, "connected", "disconnected"))
                        ))
        Next


        Dim audiowavein As Object = Nothing
        Dim audiowaveout As Object = Nothing
        ' In ASIO mode the channel lists come from the ASIO output. If that output is not created
        ' yet, both lists stay Nothing and the wavein and waveout arrays are sent empty.
        If sortingoptions.waveMode = TimeZoneDelayService.TZDUnit.WaveOutputMode.ASIO Then
            If sortingoptions._asioout IsNot Nothing Then
                audiowavein = sortingoptions._asioout.GetInputs
                audiowaveout = sortingoptions._asioout.GetOutputs

            End If
        Else

            ' In WinMM mode each entry's ID is its device index, so "ID" and "GUID" carry the same
            ' number. Where WinMM is missing the lists are empty.
            audiowavein = Helpers.GetWaveInDevices()
            audiowaveout = Helpers.GetWaveOutDevices()
        End If
        If audiowavein IsNot Nothing Then
            ' The loop variable and both lists are Object, so Count, the indexer, FriendlyName and
            ' ID are resolved at run time. This lets the same loop read the ASIO lists and the
            ' WinMM lists.
            For deviceIndex As Object = 0 To audiowavein.Count - 1
                waveinarray.Add(New JObject(
                        New JProperty("ID", deviceIndex),
                        New JProperty("Name", audiowavein(deviceIndex).FriendlyName),
                        New JProperty("GUID", audiowavein(deviceIndex).ID)
                        ))

            Next
        End If
        If audiowaveout IsNot Nothing Then
            For deviceIndex As Object = 0 To audiowaveout.Count - 1
                waveoutarray.Add(New JObject(
                        New JProperty("ID", deviceIndex),
                        New JProperty("Name", audiowaveout(deviceIndex).FriendlyName),
                        New JProperty("GUID", audiowaveout(deviceIndex).ID)
                        ))

            Next
        End If

        For unitIndex As Integer = 0 To TZDUnit.Count - 1
            Dim delayunitArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
            Dim controlportsArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
            Dim dataportsArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
            Dim clientdataportsArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
            Dim scheduleArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
            Dim wsCArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
            Dim wsSArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
            Dim axiaCArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
            Dim axiaSArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray


            Dim selectedwavein As String = Me.TZDUnit(unitIndex)._waveinDeviceString
            Dim selectedwaveout As String = Me.TZDUnit(unitIndex)._waveoutDeviceString


            Dim dataPorts As List(Of tcpServerData) = TZDUnit(unitIndex).GetTcpDataPorts()
            For i As Integer = 0 To dataPorts.Count - 1
                dataportsArray.Add(New JObject(New JProperty("port", dataPorts(i).Port)))

            Next
            Dim dataPortList As List(Of dataChannel) = TZDUnit(unitIndex).dataPortList
            ' Sorts, by controlid, the list this property returns before the loop below reads
            ' dataPortList again.
            dataPortList.Sort(Function(z, y) z.controlid.CompareTo(y.controlid))

            For channelIndex As Integer = 0 To Me.TZDUnit(unitIndex).dataPortList.Count - 1
                Dim newAddressString As String = ""
                ' Joins the names of enabled senders with ", ". For example, senders A enabled, B
                ' disabled and C enabled give "A, C". A single enabled sender gives just its name,
                ' and no enabled sender gives "".
                For senderIndex As Integer = 0 To Me.TZDUnit(unitIndex).dataPortList(channelIndex).senders.Count - 1
                    If Me.TZDUnit(unitIndex).dataPortList(channelIndex).senders(senderIndex).enabled Then
                        If Me.TZDUnit(unitIndex).dataPortList(channelIndex).senders.Count = 1 Then
                            newAddressString += Me.TZDUnit(unitIndex).dataPortList(channelIndex).senders(senderIndex).name
                        Else
                            If newAddressString = "" Then
                                newAddressString += Me.TZDUnit(unitIndex).dataPortList(channelIndex).senders(senderIndex).name
                            Else
                                newAddressString += ", " + Me.TZDUnit(unitIndex).dataPortList(channelIndex).senders(senderIndex).name
                            End If
                        End If
                    End If
                Next
                clientdataportsArray.Add(New JObject(
                    New JProperty("id", Me.TZDUnit(unitIndex).dataPortList(channelIndex).id),
                                    New JProperty("controlid", Me.TZDUnit(unitIndex).dataPortList(channelIndex).controlid),
                        New JProperty("enable", Me.TZDUnit(unitIndex).dataPortList(channelIndex).enabled),
                        New JProperty("name", Me.TZDUnit(unitIndex).dataPortList(channelIndex).name),
                        New JProperty("ipaddress",
                        Me.TZDUnit(unitIndex).dataPortList(channelIndex).receiver.address),
                        New JProperty("port", Me.TZDUnit(unitIndex).dataPortList(channelIndex).port),
                        New JProperty("initMsg", Me.TZDUnit(unitIndex).dataPortList(channelIndex).initMsg),
                        New JProperty("sendInitMsg", Me.TZDUnit(unitIndex).dataPortList(channelIndex).sendInitMsg),
                        New JProperty("isConnected", Me.TZDUnit(unitIndex).dataPortList(channelIndex).receiver.isConnected),
                        New JProperty("datatype", Me.TZDUnit(unitIndex).dataPortList(channelIndex).dataTypeString),
                        New JProperty("loggingEnabled", Me.TZDUnit(unitIndex).dataPortList(channelIndex).loggingEnabled),
                        New JProperty("address", newAddressString)
                        ))

            Next

            ' Each port list is sorted by port number, ascending.
            Dim wsControlPorts As List(Of WSControl) = TZDUnit(unitIndex).WSControlPorts
            wsControlPorts.Sort(Function(z, y) z.Port.CompareTo(y.Port))
            Dim wsStatusPorts As List(Of WSStatus) = TZDUnit(unitIndex).WSStatusPorts
            wsStatusPorts.Sort(Function(z, y) z.Port.CompareTo(y.Port))
            Dim axiaControlPorts As List(Of AxiaControl) = TZDUnit(unitIndex).ControlPorts
            axiaControlPorts.Sort(Function(z, y) z.Port.CompareTo(y.Port))
            Dim axiaStatusPorts As List(Of AxiaStatus) = TZDUnit(unitIndex).StatusPorts
            axiaStatusPorts.Sort(Function(z, y) z.Port.CompareTo(y.Port))

            ' One element per unit. The port and daylight-saving lists that follow are sent as
            ' serialized JSON strings.
            delayunitArray.Add(New JObject(
                            New JProperty("waveinselected", selectedwavein),
                             New JProperty("waveoutselected", selectedwaveout),
                             New JProperty("playerid", TZDUnit(unitIndex).playerid),
                             New JProperty("delaysizehours", TZDUnit(unitIndex).delaybyhours),
                             New JProperty("delaysizemins", TZDUnit(unitIndex).delaybymins),
                             New JProperty("delaysizeseconds", TZDUnit(unitIndex).delaybyseconds),
                             New JProperty("delaysizemilliseconds", TZDUnit(unitIndex).delaybymilliseconds),
                             New JProperty("useComputerTimeOffset", TZDUnit(unitIndex).useComputerTimeOffset),
                             New JProperty("filestorage", TZDUnit(unitIndex).filestoragecount),
                             New JProperty("tcpcontrolports", controlportsArray),
                             New JProperty("tcpdataports", dataportsArray),
                             New JProperty("tcpclientdataports", clientdataportsArray),
                             New JProperty("TZDUnitName", TZDUnit(unitIndex).TZDUnitName),
                             New JProperty("guid", TZDUnit(unitIndex).TZDUnitGuid.ToString),
                             New JProperty("fillschedule", scheduleArray),
                             New JProperty("emailGroup", TZDUnit(unitIndex).EmailGroup),
                             New JProperty("axiaControlPorts", JsonConvert.SerializeObject(TZDUnit(unitIndex).ControlPorts).ToString),
                             New JProperty("axiaStatusPorts", JsonConvert.SerializeObject(TZDUnit(unitIndex).StatusPorts).ToString),
                             New JProperty("wsControlPorts", JsonConvert.SerializeObject(TZDUnit(unitIndex).WSControlPorts).ToString),
                             New JProperty("wsStatusPorts", JsonConvert.SerializeObject(TZDUnit(unitIndex).WSStatusPorts).ToString),
                             New JProperty("daylightSaving", JsonConvert.SerializeObject(TZDUnit(unitIndex).dst).ToString)
                             ))
            ' Each unit is its own {"DelayUnit":[...]} element, so three units give three such
            ' elements ahead of the shared sections.
            mainItem.Add(New JObject(New JProperty("DelayUnit", delayunitArray)))
        Next
        mainItem.Add(New JObject(New JProperty("emailGroups", emailgroupsArray)))
        mainItem.Add(New JObject(New JProperty("WSblades", WSbladesArray)))

        mainItem.Add(New JObject(New JProperty("emailSettings", emailSettingsArray)))

        mainItem.Add(New JObject(New JProperty("wavein", waveinarray)))
        mainItem.Add(New JObject(New JProperty("waveout", waveoutarray)))
        mainItem.Add(New JObject(New JProperty("audioMode", sortingoptions.waveMode)))
        mainItem.Add(New JObject(New JProperty("serverTimeZone", sortingoptions.serverTimeZone)))
        ' The licence object from the licensing library, serialized to text.
        mainItem.Add(New JObject(New JProperty("licence", JsonConvert.SerializeObject(EPLicence.tlli.MyLicense).ToString)))
        ' Enum.GetNames returns the names in value order, from none through latch10, so a name's
        ' position in the array equals its numeric ControlType value.
        mainItem.Add(New JObject(New JProperty("ControlTypes", JsonConvert.SerializeObject([Enum].GetNames(GetType(AxiaControl.ControlType))).ToString)))
        mainItem.Add(New JObject(New JProperty("StatusTypes", JsonConvert.SerializeObject([Enum].GetNames(GetType(AxiaStatus.Status))).ToString)))

        ' The concatenation gives text such as {"port":"8080","useSSL":"True"}, with both values
        ' as strings.
        mainItem.Add(New JObject(New JProperty("WebsocketPort", "{""port"":""" & port & """,""useSSL"":""" & httpsv.IsSecure & """}")))

        mainItem.Add(New JObject(New JProperty("fileVersion", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())))


        mainItem.Add(New JObject(New JProperty("sortingOptions", sortingoptions.sortingoptions)))
        mainItem.Add(New JObject(
                    New JProperty("logPurge", sortingoptions.keepsLogsForDays)))
        mainItem.Add(New JObject(
                    New JProperty("defaultEncodingRate", sortingoptions.defaultEncodingRate)))

        ' Port and listener count of the TCP control server, as hand-built JSON text.
        mainItem.Add(New JObject(
                    New JProperty("bdsControl", "{""port"":""" & sortingoptions.tcpControlServer.Port & """, ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & sortingoptions.tcpControlServer.ListenerCount & "}")))


        mainItem.Add(New JObject(
                    New JProperty("syslog", "{""port"":""" & sortingoptions.syslogPort & """,""syslogEnabled"":""" & sortingoptions.syslogEnabled & """,""server"":""" & sortingoptions.syslogServer & """}")))

        ' Serializes the AxiaGPIO object. Its connection field is marked JsonIgnore, so only the
        ' flags and the LWRP status strings reach the page.
        mainItem.Add(New JObject(
                    New JProperty("axiagpio", JsonConvert.SerializeObject(sortingoptions.AxiaGpioObj))))

        ' When Ember+ is not running, the item keeps the same keys but reports a count of zero.
        If sortingoptions.emberplus IsNot Nothing Then
            mainItem.Add(New JObject(New JProperty("emberplus", "{""enabled"":""" & sortingoptions.useEmberPlus & """, ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & sortingoptions.emberplus.ClientList.Count & "}")))
        Else
            mainItem.Add(New JObject(New JProperty("emberplus", "{""enabled"":""" & sortingoptions.useEmberPlus & """, ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & Chr(34) & 0 & Chr(34) & "}")))
        End If

        mainItem.Add(New JObject(
        New JProperty("fileStoreLocation", sortingoptions._defaultLocations)))


        mainItem.Add(New JObject(
        New JProperty("cssTheme", cssTheme)))


        mainItem.Add(New JObject(
        New JProperty("fileStoreCount", sortingoptions._defaultFiles)))

        ' Hours come from the truncated TotalHours, while minutes and seconds are the TimeSpan
        ' components. For example, 1 day 2:30:15 gives 26, 30 and 15.
        mainItem.Add(New JObject(
       New JProperty("fileStoreBufferHours", Math.Truncate(sortingoptions._defaultBufferSize.TotalHours))))
        mainItem.Add(New JObject(
        New JProperty("fileStoreBufferMinutes", sortingoptions._defaultBufferSize.Minutes)))
        mainItem.Add(New JObject(
        New JProperty("fileStoreBufferSeconds", sortingoptions._defaultBufferSize.Seconds)))


        ' JArray.ToString uses indented formatting by default.
        returnVal = mainItem.ToString
        Return returnVal
    End Function

    Private Function buildJsonArray_Logs() As String
        Dim returnVal As String = ""
        Dim mainItem As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
        Dim logs As List(Of String) = Helpers.GetLogs
        Dim logsArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray

        For x As Integer = 0 To logs.Count - 1
            ' The integer x becomes the property name, so each entry looks like {"0":"logs/..."},
            ' with the newest file at "0" because GetLogs sorts by last write time.
            logsArray.Add(New JObject(New JProperty(x, logs(x))))
        Next
        mainItem.Add(New JObject(New JProperty("Logs", logsArray)))

        returnVal = mainItem.ToString
        Return returnVal
    End Function
    ''' <summary>
    ''' Reads the length and sample rate through NAudio. Any failure gives a zero length and an
    ''' error text in place of the sample rate, so callers get a result instead of an exception.
    ''' </summary>
    Public Shared Function GetWavFileDuration(ByVal fileName As String) As JsonWaveFormat
        Dim returnWaveFormat As New JsonWaveFormat
        Try
            Dim reader As NAudio.Wave.AudioFileReader = New NAudio.Wave.AudioFileReader(fileName)
            returnWaveFormat.length = reader.TotalTime
            returnWaveFormat.samplerate = reader.WaveFormat.SampleRate.ToString

            reader.Dispose()
            reader = Nothing
        Catch ex As Exception
            returnWaveFormat.length = New TimeSpan(0)
            returnWaveFormat.samplerate = "Error no Chunk Data"
        End Try
        Return returnWaveFormat
    End Function
    ''' <summary>
    ''' The name is "" when licensed and "Not License" otherwise, including when building the object
    ''' throws.
    ''' </summary>
    Private Function buildJsonArray_licence() As String
        Dim returnVal As String = ""
        Try
            If isLicenced = True Then
                returnVal = New JObject(New JProperty("name", "")).ToString
            Else

                returnVal = New JObject(New JProperty("name", "Not License")).ToString
            End If

        Catch ex As Exception
            returnVal = New JObject(New JProperty("name", "Not License")).ToString
        End Try


        Return returnVal
    End Function
    Private Function buildJsonArray_delaytime() As String
        Dim returnVal As String = ""

        Dim mainitem As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
        For x As Integer = 0 To TZDUnit.Count - 1
            ' Reports each unit's playerid as a string, together with its guid and current delay
            ' time.
            mainitem.Add(New JObject(
                                     New JProperty("id", TZDUnit(x).playerid.ToString),
                                     New JProperty("guid", TZDUnit(x).TZDUnitGuid.ToString),
                        New JProperty("currentdelaytime", TZDUnit(x).DelayTime)
                        ))
        Next
        returnVal = New JObject(New JProperty("delayunits", mainitem)).ToString
        Return returnVal
    End Function

    ''' <summary>
    ''' Writes an exception to the console, prefixed with id. An IOException that wraps another
    ''' exception is reported as that inner exception instead.
    ''' </summary>
    Private Shared Sub LogException(id As Integer, [e] As [Exception])
        If TypeOf e Is IOException AndAlso e.InnerException IsNot Nothing Then
            LogException(id, e.InnerException)
            Return
        ElseIf TypeOf e Is SocketException Then
            System.Console.Out.WriteLine(id & "  " & e.Message)
            Return
        Else
            System.Console.Out.WriteLine(id & " " & e.Message)
        End If

        ' Splitting on both CR and LF with RemoveEmptyEntries keeps CRLF pairs from producing
        ' blank lines. Each line is also trimmed of trailing white space, and lines left empty are
        ' skipped.
        For Each line In e.ToString().Split(ControlChars.CrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.TrimEnd(New Char(-1) {})).Where(Function(x) x.Length > 0)
            Console.Out.WriteLine(id & "    " & line)
        Next
    End Sub

End Class
