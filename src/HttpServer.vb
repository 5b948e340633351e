Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports LiteDB
Imports LameDLLWrap

''' <summary>
''' The web console: websocket-sharp's HttpServer on WebPort (HTTPS when StartHttp found a
''' certificate), the routes below, and the /tzdsocket status feed.
''' </summary>
Partial Public Class Http

    ''' <summary>
    ''' The numeric values are what the settings page posts as cssTheme and what ApplySettings
    ''' copies into the service's webTheme, so changing a number changes which theme a stored
    ''' setting selects.
    ''' </summary>
    Public Enum bootstrapTheme As Integer
        [Default] = 0
        Cerulean = 1
        Cosmo = 2
        Cyborg = 3
        Darkly = 4
        Flatly = 5
        Slate = 6
    End Enum

    ''' <summary>
    ''' HandlePost raises these after a change has been applied in memory, leaving persistence and
    ''' adding or removing players to whoever handles them.
    ''' </summary>
    Public Event SaveSettings()
    Public Event AddNewPlayer()
    Public Event DeletePlayer(guid As String)

    ' Set by Stop: open /listen requests end.
    Private stopping As Boolean = False

    ''' <summary>
    ''' For HTTPS the listener accepts only TLS 1.2 and uses the given certificate; with useSSL
    ''' False the certificate argument is not read.
    ''' </summary>
    Public Sub New(name As String, units As List(Of TZDUnit), logger As log4net.ILog, port As Integer, mailsettings As EmailSettings, service As TimeZoneDelay, axiagpio As AxiaGPIO, useSSL As Boolean, cert As X509Certificate2)
        Me.TZDUnit = units
        Me.logger = logger
        Me.port = port
        Me.EmailServerSettings = mailsettings
        Me.sortingoptions = service
        Me.axiagpio = axiagpio
        httpsv = New HttpServer(port, useSSL)
        If useSSL Then
            httpsv.SslConfiguration.ServerCertificate = cert
            httpsv.SslConfiguration.EnabledSslProtocols = SslProtocols.Tls12
        End If
#Disable Warning BC40000
        ' The factory runs once per websocket connection, so each client gets its own tzdsocket
        ' sharing this unit list and the service's _asioout.
        httpsv.AddWebSocketService(Of tzdsocket)("/tzdsocket", Function() New tzdsocket(TZDUnit, sortingoptions._asioout))
#Enable Warning BC40000
    End Sub

    ''' <summary>
    ''' Clearing stopping first lets /listen loops started after a restart keep streaming; the
    ''' handlers are attached before the server starts taking requests.
    ''' </summary>
    Public Sub Start()
        stopping = False
        AddHandler httpsv.OnGet, AddressOf HandleGet
        AddHandler httpsv.OnPost, AddressOf HandlePost
        httpsv.Start()
    End Sub

    ''' <summary>
    ''' stopping is set before the server stops so every open /listen loop sees it within one 200 ms
    ''' poll and releases its encoder; any error from the stop itself is discarded.
    ''' </summary>
    Public Sub [Stop]()
        stopping = True
        Try
            httpsv.Stop()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing before Start and after Stop, so the broadcast methods quietly send nothing
    ''' while the server is down.
    ''' </summary>
    Private Function SocketHost() As WebSocketServiceHost
        If httpsv Is Nothing OrElse Not httpsv.IsListening Then Return Nothing
        Dim host As WebSocketServiceHost = Nothing
        httpsv.WebSocketServices.TryGetServiceHost("/tzdsocket", host)
        Return host
    End Function

    ''' <summary>
    ''' Goes to every session on /tzdsocket, with no per-session filter; any failure is swallowed so
    ''' status updates never break the caller.
    ''' </summary>
    Public Sub BroadcastMessage(msg As String)
        Try
            Dim host = SocketHost()
            If host IsNot Nothing Then host.Sessions.Broadcast(msg)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub BroadcastPllMessage(msg As String)
        SendToSessions(msg, Function(s) s.SendPllMessage)
    End Sub

    Public Sub BroadcastAxiaMessage(msg As String)
        SendToSessions(msg, Function(s) s.SendAxiaMessage)
    End Sub

    ''' <summary>
    ''' Only sessions that are tzdsocket instances and whose flag the selector returns True for get
    ''' the message, written straight to that session's WebSocket.
    ''' </summary>
    Private Sub SendToSessions(msg As String, wanted As Func(Of tzdsocket, Boolean))
        Try
            Dim host = SocketHost()
            If host Is Nothing Then Return
            For Each s In host.Sessions.Sessions
                Dim t As tzdsocket = TryCast(s, tzdsocket)
                If t IsNot Nothing AndAlso wanted(t) Then t.Context.WebSocket.Send(msg)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The embedded resource (src/www) whose manifest name ends with suffix, or Nothing.
    ''' </summary>
    Public Function GetEmbeddedResource(suffix As String) As Stream
        ' The first manifest name ending with the suffix, compared case-insensitively, is taken,
        ' so a suffix such as ".login.html" must be specific enough to match just one resource.
        Dim asm = GetType(Http).Assembly
        Dim name = asm.GetManifestResourceNames().FirstOrDefault(Function(n) n.EndsWith(suffix, StringComparison.OrdinalIgnoreCase))
        If name Is Nothing Then Return Nothing
        Return asm.GetManifestResourceStream(name)
    End Function

    ''' <summary>
    ''' The user comes back through the ByRef argument; isAdmin is tested only after isLoggedin, so
    ''' a missing user never has isAdmin read.
    ''' </summary>
    Private Function GetSession(req As WebSocketSharp.Net.HttpListenerRequest, ByRef user As tzduser) As ExtendedCookie
        Dim ec As New ExtendedCookie With {.cookie = req.Cookies}
        user = getUserFromSessionID(db, ec)
        ec.isLoggedin = user IsNot Nothing
        ec.isAdmin = ec.isLoggedin AndAlso user.isAdmin
        Return ec
    End Function

    ''' <summary>
    ''' The body is always UTF-8, so contentType should name that charset where it matters.
    ''' </summary>
    Private Sub Reply(res As WebSocketSharp.Net.HttpListenerResponse, status As Integer, contentType As String, text As String)
        res.StatusCode = status
        res.ContentType = contentType
        res.WriteContent(Encoding.UTF8.GetBytes(text))
    End Sub

    ''' <summary>
    ''' The content type is set to HTML whatever the suffix; a missing resource becomes a plain-text
    ''' 404.
    ''' </summary>
    Private Sub ReplyResource(res As WebSocketSharp.Net.HttpListenerResponse, suffix As String)
        Using s = GetEmbeddedResource(suffix)
            If s Is Nothing Then
                Reply(res, 404, "text/plain", "Not Found")
                Return
            End If
            res.ContentType = "text/html; charset=utf-8"
            res.WriteContent(ReadAllBytes(s))
        End Using
    End Sub

    ''' <summary>
    ''' Every GET route and error path ends in exactly one reply except /listen, which keeps the
    ''' response open while it streams.
    ''' </summary>
    Private Sub HandleGet(sender As Object, e As HttpRequestEventArgs)
        Try
            Dim user As tzduser = Nothing
            Dim ec = GetSession(e.Request, user)
            ' Lower-casing makes routes case-insensitive: "/Settings" and "/settings" both land in
            ' the same case.
            Dim route = e.Request.Url.AbsolutePath.ToLowerInvariant()
            Select Case route
                Case "/"
                    If checkIsLoggedIn(ec) Then
                        Reply(e.Response, 200, "text/html; charset=utf-8", sendIndexPageLoggedInString(user.Username))
                    Else
                        ReplyResource(e.Response, ".login.html")
                    End If
                Case "/logout"
                    If checkIsLoggedIn(ec) Then expireSession(ec)
                    ReplyResource(e.Response, ".login.html")
                Case "/settings", "/logs", "/licence", "/delaytime"
                    ' AndAlso binds tighter than OrElse, so /settings needs an admin and the other
                    ' three need only a login; a logged-in non-admin gets 401 on /settings but
                    ' passes for /logs.
                    If route = "/settings" AndAlso Not checkIsLoggedInandAdmin(ec) OrElse Not checkIsLoggedIn(ec) Then
                        Reply(e.Response, 401, "text/plain", "Unauthorized")
                        Return
                    End If
                    Dim json As String
                    If route = "/settings" Then
                        json = buildJsonArray_settings()
                    ElseIf route = "/logs" Then
                        json = buildJsonArray_Logs()
                    ElseIf route = "/licence" Then
                        ' The licence flag is refreshed from EPLicence on every request, so the
                        ' JSON reflects the current validity rather than a value cached at
                        ' start-up.
                        isLicenced = EPLicence IsNot Nothing AndAlso EPLicence.isValid
                        json = buildJsonArray_licence()
                    Else
                        json = buildJsonArray_delaytime()
                    End If
                    Reply(e.Response, 200, "application/json", json)
                Case "/listen"
                    If Not checkIsLoggedIn(ec) Then
                        Reply(e.Response, 401, "text/plain", "Unauthorized")
                        Return
                    End If
                    ' Listen blocks this request thread until the listener disconnects or the
                    ' server stops.
                    Listen(e)
                Case Else
                    Reply(e.Response, 404, "text/plain", "Not Found")
            End Select
        Catch ex As Exception
            ' The raw URL goes into the log together with the full exception; the reply in the
            ' inner Try can itself fail if the response was already sent or closed, and that
            ' failure is ignored.
            logger.Error("Web GET " & e.Request.RawUrl & ": " & ex.ToString)
            Try
                Reply(e.Response, 500, "text/plain", ex.Message)
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' /login is the only POST open to anonymous clients; all other routes require an admin session
    ''' and answer with a JSON object holding a result.
    ''' </summary>
    Private Sub HandlePost(sender As Object, e As HttpRequestEventArgs)
        Try
            Dim user As tzduser = Nothing
            Dim ec = GetSession(e.Request, user)
            Dim route = e.Request.Url.AbsolutePath.ToLowerInvariant()
            If route = "/login" Then
                ' The whole request body is read as UTF-8 text and handed to processLogin, whose
                ' returned string becomes the HTML page sent back with status 200.
                Dim body As String = Encoding.UTF8.GetString(ReadAllBytes(e.Request.InputStream))
                Dim resp As New DordaTroHttpListnerResponse With {.httplisenter = e.Response}
                Reply(e.Response, 200, "text/html; charset=utf-8", processLogin(body, e.Response.OutputStream, resp))
                Return
            End If
            ' A logged-in user without admin rights gets 401 here, just like an anonymous one.
            If Not checkIsLoggedInandAdmin(ec) Then
                Reply(e.Response, 401, "text/plain", "Unauthorized")
                Return
            End If
            ' guid comes from the query string, not the body, for the routes that act on a single
            ' unit or server.
            Dim guid As String = e.Request.QueryString("guid")
            ' result starts as True, so routes that do not set it report success once they finish
            ' without throwing.
            Dim result As Object = True
            Dim reload As Boolean = False
            Dim restart As Boolean = False
            Select Case route
                Case "/addplayer"
                    RaiseEvent AddNewPlayer()
                Case "/deleteplayer"
                    ' Existence is checked before the delete event fires, so result says whether
                    ' the guid named a known unit, not whether the handler removed it.
                    result = sortingoptions.TZDUnits.Exists(Function(x) x.TZDUnitGuid.ToString = guid)
                    RaiseEvent DeletePlayer(guid)
                Case "/savesettings"
                    ' Settings are applied in memory first and then the event asks for them to be
                    ' saved, so the saved state includes this request's changes.
                    reload = ApplySettings(Encoding.UTF8.GetString(ReadAllBytes(e.Request.InputStream)))
                    RaiseEvent SaveSettings()
                Case "/reloadplayer"
                    result = sortingoptions.ReloadPlayer(guid)
                Case "/reloadall"
                    result = sortingoptions.ReloadAllPlayers()
                Case "/restart"
                    restart = True
                Case "/addws"
                    Dim form = FormValues(e.Request)
                    sortingoptions.AddWS(form("name"), form("address"))
                    RaiseEvent SaveSettings()
                Case "/deletews"
                    ' An unknown guid leaves key as Nothing, which gives result False, yet
                    ' SaveSettings is still raised.
                    Dim key = sortingoptions.wheatstoneblades.Keys.FirstOrDefault(Function(k) k._guid = guid)
                    If key IsNot Nothing Then sortingoptions.DeleteWSServer(key)
                    result = key IsNot Nothing
                    RaiseEvent SaveSettings()
                Case "/uploadcert"
                    ' A missing file or a wrong password makes UploadCert throw, which the outer
                    ' Catch turns into a 500 before any event or reload.
                    UploadCert(e.Request)
                    RaiseEvent SaveSettings()
                    ' A reload is scheduled so the server restarts with the certificate that
                    ' UploadCert has just made active.
                    reload = True
                Case Else
                    ' Returning here skips the JSON reply and any scheduled reload or restart.
                    Reply(e.Response, 404, "text/plain", "Not Found")
                    Return
            End Select
            ' If a route left result as Nothing, the If operator reports it as false.
            Reply(e.Response, 200, "application/json", New JObject(New JProperty("result", If(result, False))).ToString)
            ' Reloading or restarting stops this server, so it runs after the reply has gone.
            If reload Then sortingoptions.Execute(AddressOf sortingoptions.ReloadWebServer, 500)
            ' Both calls pass the same 500 to Execute, so a request that sets reload and restart
            ' would schedule both.
            If restart Then sortingoptions.Execute(AddressOf sortingoptions.Restart, 500)
        Catch ex As Exception
            logger.Error("Web POST " & e.Request.RawUrl & ": " & ex.ToString)
            Try
                Reply(e.Response, 500, "text/plain", ex.Message)
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Query string values, overlaid with an urlencoded form body when there is one.
    ''' </summary>
    Private Function FormValues(req As WebSocketSharp.Net.HttpListenerRequest) As Dictionary(Of String, String)
        ' Keys compare case-insensitively, and body values overwrite query values of the same
        ' name.
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each k As String In req.QueryString.AllKeys
            ' Query entries without a name come back with a Nothing key and are skipped.
            If k IsNot Nothing Then values(k) = req.QueryString(k)
        Next
        ' Reading the body consumes the request stream, so a caller cannot read it again after
        ' this.
        Dim body = Encoding.UTF8.GetString(ReadAllBytes(req.InputStream))
        For Each pair In body.Split("&"c)
            Dim kv = pair.Split(New Char() {"="c}, 2)
            ' Splitting only at the first "=" keeps "=" inside values, and "+" becomes a space
            ' before unescaping, so "name=A+B%2B" yields name "A B+"; pieces with no "=" are
            ' dropped.
            If kv.Length = 2 Then values(Uri.UnescapeDataString(kv(0).Replace("+", " "))) = Uri.UnescapeDataString(kv(1).Replace("+", " "))
        Next
        Return values
    End Function

    ''' <summary>
    ''' Applies a /savesettings body (the array /settings sends).
    ''' Returns True when the web server has to be reloaded (port or theme changed).
    ''' </summary>
    Private Function ApplySettings(body As String) As Boolean
        Dim reload As Boolean = False
        ' The body must be a JSON array; elements that are not objects are ignored, and unknown
        ' property names fall through the Select without effect.
        Dim items As IEnumerable(Of JObject) = JArray.Parse(body).OfType(Of JObject)()
        Dim svc = sortingoptions
        For Each item In items
            For Each p As JProperty In item.Properties()
                Dim v As JToken = p.Value
                Select Case p.Name
                    Case "DelayUnit"
                        ' DelayUnit may hold a single unit object or an array of them; both shapes
                        ' end up as a sequence passed to ApplyUnit.
                        For Each u As JObject In If(TypeOf v Is JArray, v.OfType(Of JObject)(), {CType(v, JObject)})
                            ApplyUnit(u)
                        Next
                    Case "emailSettings"
                        ' When emailSettings arrives as an array only its first object is used,
                        ' and only the keys present are changed.
                        Dim m As JObject = If(TypeOf v Is JArray, CType(v.First, JObject), CType(v, JObject))
                        Dim s = EmailServerSettings.Server
                        If m("auth") IsNot Nothing Then s.auth = CBool(m("auth"))
                        If m("mailfrom") IsNot Nothing Then s.mailfrom = CStr(m("mailfrom"))
                        If m("audioSend") IsNot Nothing Then s.sendAudio = CBool(m("audioSend"))
                        If m("server") IsNot Nothing Then s.server = CStr(m("server"))
                        If m("serverport") IsNot Nothing Then s.port = CStr(m("serverport"))
                        If m("user") IsNot Nothing Then s.user = CStr(m("user"))
                        ' The password arrives Base64-encoded and is stored as its decoded UTF-8
                        ' text.
                        If m("password") IsNot Nothing Then s.pass = Encoding.UTF8.GetString(Convert.FromBase64String(CStr(m("password"))))
                    Case "emailGroups"
                        Dim groups = EmailServerSettings.emailGroups
                        Dim kept As New List(Of EmailGroup)
                        ' The group list is rebuilt from the posted array: matched groups keep
                        ' their existing object, new ones are created, and any group absent from
                        ' the post is dropped.
                        For Each g As JObject In v
                            Dim id = CStr(g("ID"))
                            Dim eg = groups.FirstOrDefault(Function(x) x._guid = id)
                            ' A group posted without an ID gets a freshly generated guid.
                            If eg Is Nothing Then eg = New EmailGroup(CStr(g("Name")), If(id, System.Guid.NewGuid.ToString))
                            eg.groupname = CStr(g("Name"))
                            kept.Add(eg)
                        Next
                        groups.Clear()
                        groups.AddRange(kept)
                    Case "audioMode"
                        svc.waveMode = CType(CInt(v), TZDUnit.WaveOutputMode)
                    Case "serverTimeZone"
                        svc.serverTimeZone = CStr(v)
                    Case "sortingOptions"
                        svc.sortingoptions = CType(CInt(v), TimeZoneDelay.Sorting)
                    Case "logPurge"
                        svc.keepsLogsForDays = CInt(v)
                    Case "defaultEncodingRate"
                        svc.defaultEncodingRate = CInt(v)
                    Case "WebsocketPort"
                        ' The value is itself a JSON string holding a port field; a reload is
                        ' requested only when the port really changes.
                        Dim newport As Integer = CInt(JObject.Parse(CStr(v))("port"))
                        If newport <> svc.WebPort Then
                            svc.WebPort = newport
                            reload = True
                        End If
                    Case "cssTheme"
                        ' Comparing as integers means posting the current theme number does not
                        ' trigger a reload.
                        If CInt(v) <> CInt(cssTheme) Then
                            cssTheme = CType(CInt(v), bootstrapTheme)
                            svc.webTheme = CInt(v)
                            reload = True
                        End If
                    Case "bdsControl"
                        svc.TCPControlPort = CInt(JObject.Parse(CStr(v))("port"))
                    Case "syslog"
                        Dim sl = JObject.Parse(CStr(v))
                        ' moved is computed before the new server and port are stored, since it
                        ' compares the old values against the posted ones.
                        Dim moved As Boolean = svc.syslogServer <> CStr(sl("server")) OrElse svc.syslogPort <> CStr(sl("port"))
                        svc.syslogServer = CStr(sl("server"))
                        svc.syslogPort = CStr(sl("port"))
                        ' The setter ignores an unchanged value, so a moved target is applied here.
                        If moved AndAlso svc.syslogEnabled AndAlso CBool(sl("syslogEnabled")) Then svc.updateUDPAppender(svc.syslogServer, svc.syslogPort)
                        ' Enabling or disabling is applied last, after the target has been
                        ' updated, so switching on uses the new server and port.
                        svc.syslogEnabled = CBool(sl("syslogEnabled"))
                    Case "axiagpio"
                        Dim wasOn As Boolean = svc.AxiaGpioObj.useAxia
                        ' PopulateObject overwrites only the fields present in the JSON; the GPIO
                        ' service is started or stopped only when useAxia actually changes.
                        JsonConvert.PopulateObject(CStr(v), svc.AxiaGpioObj)
                        If svc.AxiaGpioObj.useAxia AndAlso Not wasOn Then
                            svc.StartAxiaGPIO()
                        ElseIf wasOn AndAlso Not svc.AxiaGpioObj.useAxia Then
                            svc.StopAxiaGPIO()
                        End If
                    Case "emberplus"
                        ' Ember+ is started or stopped only on a change of state; posting the
                        ' current state does nothing.
                        Dim ember = CBool(JObject.Parse(CStr(v))("enabled"))
                        If ember AndAlso Not svc.useEmberPlus Then
                            svc.StartEmberPlus()
                        ElseIf svc.useEmberPlus AndAlso Not ember Then
                            svc.StopEmberPlus()
                        End If
                    Case "fileStoreLocation"
                        svc._defaultLocations = CStr(v)
                    Case "fileStoreCount"
                        svc._defaultFiles = CInt(v)
                    Case "fileStoreBufferHours"
                        ' Each buffer field rebuilds the TimeSpan and keeps the other two parts;
                        ' the hours value is truncated, so "2.7" gives 2 hours.
                        svc._defaultBufferSize = New TimeSpan(CInt(Math.Truncate(CDbl(v))), svc._defaultBufferSize.Minutes, svc._defaultBufferSize.Seconds)
                    Case "fileStoreBufferMinutes"
                        ' Hours are taken from truncated TotalHours, so days fold into hours: a
                        ' 26:30:00 buffer given minutes 15 becomes 26:15:00.
                        svc._defaultBufferSize = New TimeSpan(CInt(Math.Truncate(svc._defaultBufferSize.TotalHours)), CInt(v), svc._defaultBufferSize.Seconds)
                    Case "fileStoreBufferSeconds"
                        svc._defaultBufferSize = New TimeSpan(CInt(Math.Truncate(svc._defaultBufferSize.TotalHours)), svc._defaultBufferSize.Minutes, CInt(v))
                End Select
            Next
        Next
        Return reload
    End Function

    ''' <summary>
    ''' A guid that matches no unit is ignored; only keys present in the object change the unit.
    ''' </summary>
    Private Sub ApplyUnit(u As JObject)
        Dim guid = CStr(u("guid"))
        Dim unit = TZDUnit.Find(Function(x) x.TZDUnitGuid.ToString = guid)
        If unit Is Nothing Then Return
        If u("TZDUnitName") IsNot Nothing Then unit.TZDUnitName = CStr(u("TZDUnitName"))
        ' The delay goes through DelayTime (checked against the buffer, applied live); it
        ' includes the unit's DST offset, which the four fields leave out.
        Dim base As New TimeSpan(0, unit.delaybyhours, unit.delaybymins, unit.delaybyseconds, unit.delaybymilliseconds)
        ' Each of the four parts falls back to the unit's current field when the post leaves it
        ' out.
        Dim wanted As New TimeSpan(0, If(u("delaysizehours") Is Nothing, unit.delaybyhours, CInt(u("delaysizehours"))),
                                   If(u("delaysizemins") Is Nothing, unit.delaybymins, CInt(u("delaysizemins"))),
                                   If(u("delaysizeseconds") Is Nothing, unit.delaybyseconds, CInt(u("delaysizeseconds"))),
                                   If(u("delaysizemilliseconds") Is Nothing, unit.delaybymilliseconds, CInt(u("delaysizemilliseconds"))))
        ' Only the difference between the stored fields and DelayTime is kept: fields 0:05:00 with
        ' DelayTime 1:05:00 and a posted 10 minutes give a new DelayTime of 0:10:00 + 1:00:00 =
        ' 1:10:00.
        If wanted <> base Then unit.DelayTime = wanted + (unit.DelayTime - base)
        If u("useComputerTimeOffset") IsNot Nothing Then unit.useComputerTimeOffset = CBool(u("useComputerTimeOffset"))
        If u("filestorage") IsNot Nothing Then unit.filestoragecount = CInt(u("filestorage"))
        If u("emailGroup") IsNot Nothing Then unit.EmailGroup = CStr(u("emailGroup"))
        ' Only the device IDs are saved; StartLoad derives the device strings from them.
        If u("waveinselected") IsNot Nothing Then unit.WaveInDeviceID = CStr(u("waveinselected"))
        If u("waveoutselected") IsNot Nothing Then unit.WaveOutDeviceID = CStr(u("waveoutselected"))
        ' daylightSaving is a JSON string whose fields are copied over the unit's existing dst
        ' object.
        If u("daylightSaving") IsNot Nothing Then JsonConvert.PopulateObject(CStr(u("daylightSaving")), unit.dst)
        ReplaceList(u("axiaControlPorts"), unit.ControlPorts)
        ReplaceList(u("axiaStatusPorts"), unit.StatusPorts)
        ReplaceList(u("wsControlPorts"), unit.WSControlPorts)
        ReplaceList(u("wsStatusPorts"), unit.WSStatusPorts)
    End Sub

    ''' <summary>
    ''' A port list arrives as a JSON string; the unit's own list is refilled in place.
    ''' </summary>
    Private Sub ReplaceList(Of T)(value As JToken, target As List(Of T))
        ' A missing key or a unit without that list leaves the list untouched.
        If value Is Nothing OrElse target Is Nothing Then Return
        ' Deserializing comes before Clear, so malformed JSON throws while the old list is still
        ' intact.
        Dim items = JsonConvert.DeserializeObject(Of List(Of T))(CStr(value))
        target.Clear()
        target.AddRange(items)
    End Sub

    ''' <summary>
    ''' The socket stream under websocket-sharp's ResponseStream (private field _stream of
    ''' websocket-sharp 1.0.1), so ICY headers and MP3 go to the client unwrapped.
    ''' </summary>
    Public Shared Function GetBaseStream(resp As WebSocketSharp.Net.HttpListenerResponse) As Stream
        ' The field is read by name through reflection from the response's output stream object.
        Dim f = resp.OutputStream.GetType().GetField("_stream", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return CType(f.GetValue(resp.OutputStream), Stream)
    End Function

    ''' <summary>
    ''' GET /listen?guid=&amp;type=live|post: ICY headers, then the unit's input (live) or delayed
    ''' output (post) as MP3 until the listener leaves or the server stops.
    ''' </summary>
    Private Sub Listen(e As HttpRequestEventArgs)
        ' Any type other than "post", including a missing one, selects the live input.
        Dim guid As String = e.Request.QueryString("guid")
        Dim post As Boolean = String.Equals(e.Request.QueryString("type"), "post", StringComparison.OrdinalIgnoreCase)
        Dim unit = TZDUnit.Find(Function(x) x.TZDUnitGuid.ToString = guid)
        ' A unit without a wave format has no audio yet to encode, so it gets the same 404 as an
        ' unknown guid.
        If unit Is Nothing OrElse unit._globalWaveFormat Is Nothing Then
            Reply(e.Response, 404, "text/plain", "No such unit")
            Return
        End If
        ' The same defaultEncodingRate number serves both as the LAMEPreset value and as the rate
        ' argument.
        Dim enc As New webencoder(unit._globalWaveFormat, CType(sortingoptions.defaultEncodingRate, LAMEPreset), sortingoptions.defaultEncodingRate)
        ' One delegate instance is kept so the Finally block can detach exactly the handler that
        ' was attached.
        Dim handler As New EventHandler(Of NAudio.Wave.WaveInEventArgs)(AddressOf enc.AddSamples)
        ' post listens on DelayedAudio and live on LiveAudio; the same choice is repeated when the
        ' handler is removed.
        If post Then AddHandler unit.DelayedAudio, handler Else AddHandler unit.LiveAudio, handler
        Try
            WriteIcy(guid, e.Response)
            Dim base = GetBaseStream(e.Response)
            enc.AddStream(base)
            ' Returning would let websocket-sharp close the response and append its own reply.
            While Not stopping AndAlso enc.HasStream(base)
                Thread.Sleep(200)
            End While
        Finally
            ' Detaching first stops the unit from feeding the encoder before it is disposed; Abort
            ' then closes the connection without a normal response ending.
            If post Then RemoveHandler unit.DelayedAudio, handler Else RemoveHandler unit.LiveAudio, handler
            enc.Dispose()
            e.Response.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' POST /uploadcert (multipart: file, password): the PFX is checked, stored under cert/ with an
    ''' sslcertificates record, and made the active certificate (sslCertPath = the record's guid).
    ''' </summary>
    Private Sub UploadCert(req As WebSocketSharp.Net.HttpListenerRequest)
        ' MimeKit parses the body using the request's own Content-Type; a body that is not
        ' multipart fails on the cast below.
        Dim entity = MimeKit.MimeEntity.Load(MimeKit.ContentType.Parse(req.ContentType), req.InputStream)
        Dim password As String = ""
        Dim filename As String = Nothing
        Dim data As Byte() = Nothing
        For Each part As MimeKit.MimePart In CType(entity, MimeKit.Multipart).OfType(Of MimeKit.MimePart)()
            Using ms As New MemoryStream()
                part.Content.DecodeTo(ms)
                ' A part that has a file name is taken as the certificate, and if several do, the
                ' last one wins; the password is the part named "password", and it stays empty
                ' when that part is absent.
                If part.FileName IsNot Nothing Then
                    ' GetFileName strips any directory part of the client's file name, so the file
                    ' is written directly inside cert/.
                    filename = Path.GetFileName(part.FileName)
                    data = ms.ToArray()
                ElseIf part.ContentDisposition?.Parameters("name") = "password" Then
                    password = Encoding.UTF8.GetString(ms.ToArray())
                End If
            End Using
        Next
        If data Is Nothing Then Throw New ArgumentException("No certificate file")
        ' Loading the PFX with the password comes before any file or record is written, so a bad
        ' file or password throws and leaves nothing behind.
        Dim cert As New X509Certificate2(data, password)
        Dim dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cert")
        Directory.CreateDirectory(dir)
        ' A file already in cert/ with the same name is overwritten.
        File.WriteAllBytes(Path.Combine(dir, filename), data)
        Dim rec As New sslcertificates With {
            .Filename = filename,
            .Password = PasswordHash.Encode(password),
            .CommonName = cert.GetNameInfo(X509NameType.SimpleName, False),
            .Issuer = cert.Issuer,
            .IssueDate = cert.NotBefore,
            .ExpirationDate = cert.NotAfter,
            .SerialNumber = cert.SerialNumber,
            .SignatureAlgorithm = cert.SignatureAlgorithm.FriendlyName,
            .EncryptionStrength = If(cert.PublicKey.Key IsNot Nothing, cert.PublicKey.Key.KeySize, 0)
        }
        db.GetCollection(Of sslcertificates)("sslcertificates").Insert(rec)
        ' The active certificate is identified by the record's guid, not by the file path.
        sortingoptions.sslCertPath = rec._guid
        logger.Info("SSL certificate uploaded: " & rec.CommonName)
    End Sub

End Class
