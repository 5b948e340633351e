Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Xml

''' <summary>
''' The web console as StartHttp builds it, over a real LiteDB file next to the service
''' assembly, one ASIO stand-in unit added through AddNewPlayer, and a free port.
''' </summary>
Public Class WebFixture
    Implements IDisposable
    ''' <summary>
    ''' Settings.xml and both database files are written and deleted in the folder of the service
    ''' assembly.
    ''' </summary>
    Public Shared ReadOnly Dir As String = Path.GetDirectoryName(GetType(TimeZoneDelay).Assembly.Location)
    Public ReadOnly Svc As New TimeZoneDelay
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly Store As String = Path.Combine(Path.GetTempPath(), "tzd-web-" & Guid.NewGuid.ToString("N"))


    ''' <summary>
    ''' IClassFixture builds this once for all WebTests, so they share one service, database and
    ''' initial unit. Tests that add a unit delete it again.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Store)
        ' Only the web port and empty mail fields, with no units, so the only unit is the one
        ' AddNewPlayer creates.
        File.WriteAllText(Path.Combine(Dir, "Settings.xml"), "<configuration><globalSettings><webPort>" & Port & "</webPort><mailServer/><mailPort/><mailAuth>false</mailAuth><mailUser/><mailPass/><mailFrom/><mailGroups/></globalSettings><TimeZoneDelay/></configuration>")
        ' Removing both database files gives each run an empty database. File.Delete does not
        ' throw for a missing file.
        File.Delete(Path.Combine(Dir, "tzdserver.db"))
        File.Delete(Path.Combine(Dir, "tzdserver-log.db"))
        TimeZoneDelay.logger = log4net.LogManager.GetLogger("WebTests")
        Svc.LoadDatabase()
        Svc.WebPort = Port
        ' These defaults are set before AddNewPlayer creates the unit.
        Svc.waveMode = TZDUnit.WaveOutputMode.ASIO
        Svc._defaultBufferSize = TimeSpan.FromMinutes(1)
        Svc._defaultFiles = 2
        Svc._defaultLocations = Store
        ' As LoadSettings leaves it: the licence library refuses.
        GetType(TimeZoneDelay).GetField("EPLicence", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, New Licence With {.tlli = New TreeksLicensingLibrary2.EasyIntegration.TLLInterface({}, "", False)})
        ' Only constructed, never listening.
        Svc.tcpControlServer = New tcpServer(FreePort(), Svc.TZDUnits)
        SetMailSettings(Svc)
        Svc._asioout = New ccAsioOut(Svc.TZDUnits, Svc.AsioClear, TimeZoneDelay.logger, Store, "")
        Svc.AddNewPlayer()
        Svc.StartHttp()
        ' StartHttp returns before the listener may be ready, so the fixture waits until a connect
        ' succeeds.
        WaitListening()
    End Sub

    ''' <summary>
    ''' Tries to connect every 100 ms. After 10 s it rethrows the last SocketException, so a server
    ''' that never listens fails the test instead of hanging it.
    ''' </summary>
    Public Sub WaitListening()
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Do
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch ex As SocketException
                If sw.ElapsedMilliseconds > 10000 Then Throw
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Svc.http?.Stop()
        ' Iterates a copy of the unit list.
        For Each u In Svc.TZDUnits.ToArray
            u.StopTZDUnit()
        Next
        Svc._asioout.StopAsio()
        Svc.db.Dispose()
        Try
            Directory.Delete(Store, True)
        Catch ex As Exception
        End Try
    End Sub
End Class

Public Class WebTests
    Implements IClassFixture(Of WebFixture)
    Private ReadOnly F As WebFixture

    Public Sub New(f As WebFixture)
        Me.F = f
    End Sub

    Private Function Url(p As String, Optional secure As Boolean = False) As String
        Return If(secure, "https", "http") & "://127.0.0.1:" & F.Port & p
    End Function

    ''' <summary>One request; returns status, body and the JSESSIONID it set (or Nothing).</summary>
    Private Function Req(method As String, p As String, Optional session As String = Nothing, Optional body As String = "", Optional secure As Boolean = False) As (Status As Integer, Body As String, Session As String)
        ' KeepAlive off makes each request use its own connection.
        Dim r = CType(WebRequest.Create(Url(p, secure)), HttpWebRequest)
        r.Method = method
        r.KeepAlive = False
        r.Timeout = 15000
        If session IsNot Nothing Then r.Headers.Add("Cookie", "JSESSIONID=" & session)
        If method = "POST" Then
            Dim b = Encoding.UTF8.GetBytes(body)
            r.ContentType = "application/x-www-form-urlencoded"
            Using s = r.GetRequestStream()
                s.Write(b, 0, b.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        ' GetResponse throws on 4xx and 5xx, but the exception's Response still carries status and
        ' body, so 401 is returned as a value. A failure with no response still propagates.
        Try
            resp = CType(r.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            Dim rd As New StreamReader(resp.GetResponseStream())
            ' The value stops at ';' or ',', so when several cookies share one Set-Cookie header
            ' only the JSESSIONID value is taken.
            Dim m = RegularExpressions.Regex.Match(If(resp.Headers("Set-Cookie"), ""), "JSESSIONID=([^;,]+)")
            Return (CInt(resp.StatusCode), rd.ReadToEnd(), If(m.Success, m.Groups(1).Value, Nothing))
        End Using
    End Function

    Private Function Login() As String
        Dim r = Req("POST", "/login", body:="member_name=admin&member_password=password")
        Assert.NotNull(r.Session)
        Return r.Session
    End Function

    Private Shared Function SettingsXml() As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(WebFixture.Dir, "Settings.xml"))
        Return doc
    End Function

    <Fact>
    Public Sub LoginSessionsAndJsonRoutes()
        ' Only the password's case differs, and the login is refused: no session is set, and an
        ' anonymous GET of /settings gets 401.
        Dim bad = Req("POST", "/login", body:="member_name=admin&member_password=Password")
        Assert.Contains("Error Wrong Password", bad.Body)
        Assert.Contains("ahashakeheartache", bad.Body)
        Assert.Null(bad.Session)
        Assert.Equal(401, Req("GET", "/settings").Status)

        ' Two sessions still open for admin: the next login expires both.
        Dim cookies = F.Svc.db.GetCollection(Of RPCookie)("cookies")
        ' Two admin sessions are inserted straight into the cookies collection. old-2 is accepted
        ' before the next login.
        cookies.Insert(New RPCookie With {.Username = "admin", .SessionID = "old-1"})
        cookies.Insert(New RPCookie With {.Username = "admin", .SessionID = "old-2"})
        Assert.Equal(200, Req("GET", "/delaytime", "old-2").Status)

        ' A good login returns the page titled with the host name and ends every earlier admin
        ' session, so old-2 then gets 401.
        Dim ok = Req("POST", "/login", body:="member_name=admin&member_password=password&remember=1")
        Assert.NotNull(ok.Session)
        Assert.Contains("id=""logout""", ok.Body)
        Assert.Contains("<title>" & Dns.GetHostName() & "</title>", ok.Body)
        Assert.Equal(401, Req("GET", "/delaytime", "old-2").Status)
        Assert.Contains("id=""logout""", Req("GET", "/", ok.Session).Body)

        Dim unit = F.Svc.TZDUnits(0)
        Dim settings = Req("GET", "/settings", ok.Session)
        Assert.Equal(200, settings.Status)
        Assert.Contains("""guid"": """ & unit.TZDUnitGuid.ToString & """", settings.Body)
        Assert.Contains(unit.TZDUnitGuid.ToString, Req("GET", "/delaytime", ok.Session).Body)
        ' The fixture's licence refuses, so /licence reports no licence.
        Assert.Contains("Not License", Req("GET", "/licence", ok.Session).Body)
        Assert.Contains("Logs", Req("GET", "/logs", ok.Session).Body)
        For Each p In {"/logs", "/licence", "/delaytime"}
            Assert.Equal(401, Req("GET", p).Status)
        Next

        ' Logout returns the login form and ends the session, so the same cookie then gets 401.
        Assert.Contains("frmLogin", Req("GET", "/logout", ok.Session).Body)
        Assert.Equal(401, Req("GET", "/settings", ok.Session).Status)

        ' A password with &, + and % logs in as typed (form-encoded by the browser).
        F.Svc.db.GetCollection(Of tzduser)("users").Insert(New tzduser With {.Username = "op", .Password = PasswordHash.Encode("a&b+c%d")})
        ' EscapeDataString encodes &, + and %. The login succeeds only if the server's form
        ' decoding restores each of them exactly.
        Assert.NotNull(Req("POST", "/login", body:="member_name=op&member_password=" & Uri.EscapeDataString("a&b+c%d")).Session)
    End Sub

    <Fact>
    Public Sub UnitActionsPersistAndBroadcast()
        Dim session = Login()
        Dim messages As New List(Of String)
        Dim meters As New List(Of Byte())
        Using ws As New WebSocketSharp.WebSocket("ws://127.0.0.1:" & F.Port & "/tzdsocket")
            ' Binary frames are meter data and text frames are console messages. Both lists are
            ' locked because WebSocketSharp raises OnMessage on its own thread while the test
            ' reads them.
            AddHandler ws.OnMessage, Sub(s, e)
                                         SyncLock messages
                                             If e.IsBinary Then meters.Add(e.RawData) Else messages.Add(e.Data)
                                         End SyncLock
                                     End Sub
            ws.Connect()
            Assert.Equal(WebSocketSharp.WebSocketState.Open, ws.ReadyState)
            ws.Send("{""control"":""metermsgon""}")
            ws.Send("{""control"":""fastmetermsgon""}")

            Dim before = F.Svc.TZDUnits.Count
            ' /addplayer adds one unit and writes its DelayUnit to Settings.xml.
            Assert.Equal(200, Req("POST", "/addplayer", session).Status)
            Assert.Equal(before + 1, F.Svc.TZDUnits.Count)
            Dim unit = F.Svc.TZDUnits.Last()
            Dim guid = unit.TZDUnitGuid.ToString
            Assert.NotNull(SettingsXml().SelectSingleNode("//DelayUnit[FriendlyName='" & unit.TZDUnitName & "']"))

            ' The page's round trip: /settings as sent, edited, posted back whole.
            ' The mail password is not sent, and the save keeps it.
            F.Svc.http.EmailServerSettings.Server.pass = "mail-pass"
            ' The mail password must not appear in /settings, checked here in its Base64 form.
            Dim body = Req("GET", "/settings", session).Body
            Assert.DoesNotContain(Convert.ToBase64String(Encoding.UTF8.GetBytes("mail-pass")), body)
            Dim json = Newtonsoft.Json.Linq.JArray.Parse(body)
            ' The JSONPath takes every DelayUnit of every array element, then the one with this
            ' unit's guid.
            Dim mine = json.SelectTokens("$[*].DelayUnit[*]").First(Function(t) CStr(t("guid")) = guid)
            mine("TZDUnitName") = "Renamed"
            mine("delaysizeseconds") = 7
            mine("waveinselected") = "Input 3"
            mine("waveoutselected") = "Output 3"
            ' The whole edited document is posted back. The save sets a 7 s delay and keeps the
            ' server's mail password, even though the GET left it out.
            Assert.Equal(200, Req("POST", "/savesettings", session, json.ToString).Status)
            Assert.Equal(TimeSpan.FromSeconds(7), unit.DelayTime)
            Assert.Equal("mail-pass", F.Svc.http.EmailServerSettings.Server.pass)

            ' Reloading reads the unit back from Settings.xml and tells the console.
            Assert.Equal(200, Req("POST", "/reloadplayer?guid=" & guid, session).Status)
            Dim sw = Diagnostics.Stopwatch.StartNew()
            While Not messages.ToArray().Any(Function(m) m.Contains(guid) AndAlso m.Contains("reload")) AndAlso sw.ElapsedMilliseconds < 3000
                Thread.Sleep(50)
            End While
            Assert.Contains(messages.ToArray(), Function(m) m.Contains(guid) AndAlso m.Contains("reload"))
            Dim reloaded = F.Svc.TZDUnits.Single(Function(u) u.playerid = unit.playerid)
            Assert.Equal("Renamed", reloaded.TZDUnitName)
            Assert.Equal(7, reloaded.delaybyseconds)
            ' The selections "Input 3" and "Output 3" must come back from Settings.xml as offsets
            ' 2 and 2.
            Assert.Equal({2, 2}, {reloaded.asioinputoffset, reloaded.asiooutputoffset})

            ' Meter frames: 57 bytes per unit, "<&" ... "&>".
            Dim frame = meters.ToArray().Last()
            Assert.True(frame.Length > 0 AndAlso frame.Length Mod 57 = 0, "meter frame of " & frame.Length)
            Assert.Equal("<&", Encoding.ASCII.GetString(frame, 0, 2))
            Assert.Equal("&>", Encoding.ASCII.GetString(frame, 55, 2))
            ' A frame that cannot be built (a level out of byte range) is skipped; frames go on after it.
            reloaded.inLeftDB = -200
            Thread.Sleep(500)
            reloaded.inLeftDB = reloaded.MinDb
            SyncLock messages
                meters.Clear()
            End SyncLock
            Thread.Sleep(1000)
            Assert.NotEmpty(meters.ToArray())

            ' Reads the JSON result of /deleteplayer. It is True when the unit is removed and
            ' False for a guid that no longer exists.
            Dim delete = Function() CBool(Newtonsoft.Json.Linq.JObject.Parse(Req("POST", "/deleteplayer?guid=" & reloaded.TZDUnitGuid.ToString, session).Body)("result"))
            Assert.True(delete())
            Assert.Equal(before, F.Svc.TZDUnits.Count)
            Assert.Null(SettingsXml().SelectSingleNode("//DelayUnit[FriendlyName='Renamed']"))
            Assert.False(delete()) ' that guid is gone now
        End Using
    End Sub

    <Fact>
    Public Sub ListenSendsIcyHeadersAndMp3Frames()
        Dim session = Login()
        Dim unit = F.Svc.TZDUnits(0)
        ' /listen needs a valid licence on the unit.
        unit.EPLicence = New Licence With {.isValid = True}
        Using c As New TcpClient("127.0.0.1", F.Port)
            Dim s = c.GetStream()
            ' A raw HTTP request, so the status line and ICY headers can be read exactly as sent.
            Dim get1 = Encoding.ASCII.GetBytes("GET /listen?guid=" & unit.TZDUnitGuid.ToString & "&type=live HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & "Cookie: JSESSIONID=" & session & vbCrLf & vbCrLf)
            s.Write(get1, 0, get1.Length)
            s.ReadTimeout = 5000
            Dim data As New MemoryStream()
            Dim buf(8191) As Byte
            Dim sw = Diagnostics.Stopwatch.StartNew()
            ' Collects the stream for 3.5 s, or until the server closes it. ReadTimeout bounds
            ' each single read at 5 s.
            While sw.ElapsedMilliseconds < 3500
                Dim n = s.Read(buf, 0, buf.Length)
                If n = 0 Then Exit While
                data.Write(buf, 0, n)
            End While
            Dim all = data.ToArray()
            Dim text = Encoding.ASCII.GetString(all)
            Dim headEnd = text.IndexOf(vbCrLf & vbCrLf)
            Assert.True(headEnd > 0, "no header end")
            Dim head = text.Substring(0, headEnd)
            Assert.StartsWith("HTTP/1.1 200 OK", head)
            Assert.Contains("Content-Type: audio/mpeg", head)
            Assert.Contains("icy-name: TimezoneDelayService", head)
            Dim frames = 0
            ' The MP3 data starts 4 bytes after the blank-line index, past the two CRLF pairs.
            Using mp3 As New MemoryStream(all, headEnd + 4, all.Length - headEnd - 4)
                Do
                    Dim fr As NAudio.Wave.Mp3Frame = Nothing
                    Try
                        ' LoadFromStream gives Nothing at the end of the data and throws on a cut
                        ' frame. Either one ends the count.
                        fr = NAudio.Wave.Mp3Frame.LoadFromStream(mp3)
                    Catch ex As EndOfStreamException
                    End Try
                    If fr Is Nothing Then Exit Do
                    Assert.Equal(48000, fr.SampleRate)
                    frames += 1
                Loop
            End Using
            ' Bitrate is bits over duration, where duration is frames × 1152 / 48000 s. For
            ' example, 146 frames last 3.504 s, and 56000 bytes give 448000 bits / 3.504 ≈ 128
            ' kbps.
            Dim kbps = (all.Length - headEnd - 4) * 8 / (frames * 1152 / 48000) / 1000
            Console.WriteLine($"/listen: {all.Length - headEnd - 4} MP3 bytes, {frames} frames ({kbps:0} kbps) in 3.5 s")
            ' About 3.5 s of audio (1152 samples a frame at 48 kHz): float input read as 16-bit
            ' would double it, pacing by 16-bit bytes would halve it.
            Assert.True(frames >= 60 AndAlso frames <= 250, "MP3 frames: " & frames)
        End Using
    End Sub

    <Fact>
    Public Sub UploadedPfxServesHttps()
        Dim session = Login()
        Dim tmp = Path.Combine(F.Store, "pfx")
        Directory.CreateDirectory(tmp)
        ' Reads stderr to its end before WaitForExit, so a full pipe cannot stall openssl.
        Dim openssl = Sub(args As String)
                          Using p = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("openssl", args) With {.WorkingDirectory = tmp, .UseShellExecute = False, .RedirectStandardError = True})
                              p.StandardError.ReadToEnd()
                              p.WaitForExit()
                          End Using
                      End Sub
        openssl("req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -days 2 -subj /CN=localhost")
        ' Packs the key and certificate into a password-protected PFX. The PBE and MAC algorithms
        ' are named explicitly rather than left to the tool's defaults.
        openssl("pkcs12 -export -out c.pfx -inkey k.pem -in c.pem -passout pass:s3cret -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1")
        Try
            Using client As New HttpClient(), form As New MultipartFormDataContent()
                form.Add(New ByteArrayContent(File.ReadAllBytes(Path.Combine(tmp, "c.pfx"))), "file", "web-test.pfx")
                form.Add(New StringContent("s3cret"), "password")
                Dim msg As New HttpRequestMessage(HttpMethod.Post, Url("/uploadcert")) With {.Content = form}
                msg.Headers.Add("Cookie", "JSESSIONID=" & session)
                ' The upload sends the PFX as "file" and its password as "password", with the
                ' session cookie.
                Assert.Equal(HttpStatusCode.OK, client.SendAsync(msg).Result.StatusCode)
            End Using
            Dim sw = Diagnostics.Stopwatch.StartNew()
            ' useSSL may be set only after the upload reply, so it is polled for up to 5 s before
            ' waiting for the listener to come back.
            While Not F.Svc.useSSL AndAlso sw.ElapsedMilliseconds < 5000
                Thread.Sleep(100)
            End While
            Assert.True(F.Svc.useSSL)
            F.WaitListening()
            ' The self-signed certificate is not trusted, so every certificate is accepted for
            ' this request. The callback is reset in Finally.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ServicePointManager.ServerCertificateValidationCallback = Function() True
            Dim page = Req("GET", "/", secure:=True)
            Assert.Equal(200, page.Status)
            Assert.Contains("frmLogin", page.Body)
        Finally
            ' Undoes the switch: drops the callback, deletes the uploaded certificate from the
            ' application's cert folder, clears the certificate path and restarts HTTP, so the
            ' other tests get plain HTTP again.
            ServicePointManager.ServerCertificateValidationCallback = Nothing
            File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cert", "web-test.pfx"))
            F.Svc.sslCertPath = ""
            F.Svc.http.Stop()
            F.Svc.StartHttp()
            F.WaitListening()
        End Try
    End Sub
End Class
