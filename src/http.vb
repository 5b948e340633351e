Option Compare Text

Imports System.IO
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports LiteDB
Imports System.Net

Partial Public Class Http


    ''' <summary>
    ''' LiteDB store that every instance method reads and writes: the "users" collection holds
    ''' accounts and the "cookies" collection holds session records keyed by SessionID and Username.
    ''' </summary>
    Public db As LiteDatabase
    ''' <summary>
    ''' JsonIgnore keeps the logger out of Json.NET serialization of this class; it is only used to
    ''' log successful logins.
    ''' </summary>
    <JsonIgnore()>
    Public logger As log4net.ILog


    ''' <summary>
    ''' Encodes the text as UTF-8 and appends CRLF, the line terminator HTTP header lines need, then
    ''' writes the bytes straight to the stream.
    ''' </summary>
    Public Sub Writeline(sw As Stream, str As String)
        Dim b As Byte() = UTF8Encoding.UTF8.GetBytes(str + vbCrLf)
        sw.Write(b, 0, b.Length)
    End Sub

    ''' <summary>
    ''' Writes a raw HTTP status line and ICY/Icecast-style headers directly onto the response's
    ''' base stream, so the listener's own header handling is not used. The final empty Writeline
    ''' produces the blank line that ends the headers, and audio bytes written afterwards form the
    ''' body.
    ''' </summary>
    Public Sub WriteIcy(guid As String, web As WebSocketSharp.Net.HttpListenerResponse)
        Dim sw As IO.Stream = GetBaseStream(web)
        Writeline(sw, "HTTP/1.1 200 OK")
        Writeline(sw, "Access-Control-Allow-Origin: *")
        Writeline(sw, "Content-Type: audio/mpeg")
        Writeline(sw, "rp-guid: " & guid)
        ' Looks up the unit whose GUID string equals the requested guid and takes its wave format
        ' for the sample rate and channel count.
        Dim fmt As NAudio.Wave.WaveFormat = TZDUnit.Find(Function(x) x.TZDUnitGuid.ToString = guid)._globalWaveFormat
        ' The same configured bitrate feeds icy-br, ice-audio-info and the description text.
        Dim br As Integer = sortingoptions.defaultEncodingRate
        Writeline(sw, "icy-br: " & br)
        Writeline(sw, "ice-audio-info: bitrate=" & br & ";samplerate=" & fmt.SampleRate & ";channels=" & fmt.Channels)
        Writeline(sw, "icy-description: MP3 " & br & " Kbps")
        Writeline(sw, "icy-genre: TimezoneDelayService")
        Writeline(sw, "icy-name: TimezoneDelayService")
        Writeline(sw, "icy-pub: 1")
        Writeline(sw, "icy-url: http://www.streamvendor.example")
        Writeline(sw, "Transfer-Encoding: identity")
        Writeline(sw, "Connection: keep-alive")
        Writeline(sw, "")
    End Sub


    ''' <summary>
    ''' Parses a urlencoded login body, checks the password against the stored user, and on success
    ''' expires the user's active sessions, issues a new JSESSIONID cookie and stores a matching
    ''' RPCookie record. Every failure returns the login page with an error message, and success
    ''' returns the index page HTML.
    ''' </summary>
    Public Function processLogin(data As String, sw As Stream, header As DordaTroHttpListnerResponse) As String


        Dim username As String = ""
        Dim pass As String = ""
        Dim mypasshash As String = ""
        Dim t As Date = Date.Now.ToUniversalTime
        Dim t1 As Date
        Dim isloginsuccess As Boolean = False


        Dim cookie As String = ""
        ' t1 is one day after the current UTC time; it is both the stored expiry and, with
        ' "remember", the browser cookie expiry.
        t1 = t.Add(New TimeSpan(1, 0, 0, 0))

        Dim form() As String
        Dim mycookieuser As tzduser = Nothing



        ' The parser assumes member_name is the first field and member_password the second.
        ' Example: "member_name=bob&member_password=p%2Bss+1" gives username "bob" and password
        ' "p+ss 1", because "+" becomes a space before unescaping, so an escaped %2B survives as
        ' "+".
        If data.Contains("member_name") And data.Contains("member_password") Then
            form = data.Split("&")
            username = System.Uri.UnescapeDataString(form(0).Replace("member_name=", "").Replace("+", " "))

            'check if there is a domain and group in the username
            If username.Contains("\") Then
                ' A "prefix\name" login keeps only the part after the backslash, for example
                ' "corp\bob" becomes "bob"; mypasshash briefly holds the prefix before it is
                ' reused for the password.
                mypasshash = Left(username, username.IndexOf("\"))
                username = username.Replace(mypasshash, "").Replace("\", "")
            End If
            pass = System.Uri.UnescapeDataString(form(1).Replace("member_password=", "").Replace("+", " "))

            'get the user with the username above

            Dim users As LiteCollection(Of tzduser) = db.GetCollection(Of tzduser)("users")
            users.EnsureIndex(Function(x) x.Username)
            Dim matchingUsers As IEnumerable(Of tzduser) = users.Find(Function(x) x.Username.Equals(username), 0, Integer.MaxValue)

            mycookieuser = matchingUsers.ElementAtOrDefault(0)
            If matchingUsers IsNot Nothing And matchingUsers.Count > 0 Then
                ' The stored password is decoded with PasswordHash.Decode and compared ordinally,
                ' so case matters here even under Option Compare Text.
                mypasshash = PasswordHash.Decode(mycookieuser.Password)
                If String.Equals(pass, mypasshash, StringComparison.Ordinal) Then
                    isloginsuccess = True
                Else
                    Return sendLoginFormError(sw, "Error Wrong Password")
                End If

            Else
                Return sendLoginFormError(sw, "Error No User Found")
            End If


        Else
                Return sendLoginFormError(sw, "Error in Form")
        End If

        'output the html of the index page
        If isloginsuccess Then
            Dim selector As String = Guid.NewGuid.ToString
            Dim sessionID As String = Guid.NewGuid.ToString
            Dim passhash As String = PasswordHash.Encode(selector)
            Dim sessionIDHash As String = PasswordHash.Encode(sessionID)

            'we need to put in session and state of things.
            Dim cookies As LiteCollection(Of RPCookie) = db.GetCollection(Of RPCookie)("cookies")

            cookies.EnsureIndex(Function(x) x.Username)
            ' ToList materialises the query before the loop updates the same collection.
            Dim sessions As IEnumerable(Of RPCookie) = cookies.Find(Function(x) x.Username.Equals(username) And x.isExpired = False, 0, Integer.MaxValue).ToList()

            If sessions IsNot Nothing And sessions.Count > 0 Then
                'expire existing sessions
                For i As Integer = 0 To sessions.Count - 1
                    ' Marks each old session expired instead of deleting it, so only the session
                    ' created below stays active for this user.
                    Dim c As RPCookie = sessions.ElementAtOrDefault(i)
                    c.isExpired = True
                    cookies.Update(c)
                Next
            End If


            ' This third GUID is the value that goes into the browser cookie and into SessionID;
            ' all later lookups use it.
            Dim mysesid As String = Guid.NewGuid.ToString
            Dim mycookie As WebSocketSharp.Net.Cookie = New WebSocketSharp.Net.Cookie("JSESSIONID", mysesid)

            ' Without a "remember=" field the cookie has no Expires and the browser treats it as a
            ' session cookie, while the database record still gets t1.
            If form.Any(Function(f) f.StartsWith("remember=")) Then
                mycookie.Expires = t1
            End If

            header.httplisenter.AppendCookie(mycookie)


            'create a cookie referance for this session id
            Dim mynewcookie As New RPCookie With {.Username = username, .PasswordHash = passhash, .SelectorHash = sessionIDHash, .Expirey = t1.ToString("dd-MM-yyyy HH:mm:ss"), .SessionID = mysesid}
            cookies.Insert(mynewcookie)

            'add this user to holder
            header.rpuser = New CookieUser With {.cookie = mynewcookie}

            logger.Info("User logged in: " & username)

            Return sendIndexPageLoggedInString(username)
        End If
        Return sendLoginFormError(sw, "Login Failed")
    End Function

    ''' <summary>
    ''' Deletes the first record whose SessionID equals the request's JSESSIONID, whether or not it
    ''' is already marked expired.
    ''' </summary>
    Public Sub expireSession(header As ExtendedCookie)
        Dim cookies As LiteCollection(Of RPCookie) = db.GetCollection(Of RPCookie)("cookies")

        cookies.EnsureIndex(Function(x) x.SessionID)
        Dim sessionID As String = header.cookie("JSESSIONID").Value
        Dim sessions As IEnumerable(Of RPCookie) = cookies.Find(Function(x) x.SessionID.Equals(sessionID), 0, Integer.MaxValue)

        If sessions IsNot Nothing And sessions.Count > 0 Then
            cookies.Delete(sessions.ElementAtOrDefault(0).Id)
        End If
    End Sub

    Public Function ReadAllBytes(instream As Stream) As Byte()
        Dim mydata() As Byte
        ' A MemoryStream returns its whole buffer through ToArray, regardless of position, while
        ' other streams are copied from their current position to the end.
        If TypeOf instream Is MemoryStream Then Return (CType(instream, MemoryStream)).ToArray()

        Using memStream = New MemoryStream()
            instream.CopyTo(memStream)
            mydata = memStream.ToArray()
        End Using
        Return mydata
    End Function

    ''' <summary>
    ''' Only the isAdmin flag is tested; the result is returned as an Object holding a Boolean.
    ''' </summary>
    Public Function checkIsLoggedInandAdmin(rpuser As ExtendedCookie)
        If rpuser.isAdmin Then
            Return True
        End If
        Return False
    End Function

    Public Function checkIsLoggedIn(user As ExtendedCookie)
        If user.isLoggedin Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing for a null collection; Dictionary.Add throws if two cookies share a name.
    ''' The next overload does the same for WebSocketSharp cookies.
    ''' </summary>
    Public Function cookieCollectionToList(cookie As System.Net.CookieCollection) As Dictionary(Of String, String)
        If cookie IsNot Nothing Then
            Dim mylist As Dictionary(Of String, String) = New Dictionary(Of String, String)()
            For i As Integer = 0 To cookie.Count - 1
                mylist.Add(cookie(i).Name, cookie(i).Value)
            Next
            Return mylist
        End If
        Return Nothing
    End Function

    Public Function cookieCollectionToList(cookie As WebSocketSharp.Net.CookieCollection) As Dictionary(Of String, String)
        If cookie IsNot Nothing Then
            Dim mylist As Dictionary(Of String, String) = New Dictionary(Of String, String)()
            For i As Integer = 0 To cookie.Count - 1
                mylist.Add(cookie(i).Name, cookie(i).Value)
            Next
            Return mylist
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes only the first record for the username, expired or active, and returns True when one
    ''' was deleted.
    ''' </summary>
    Public Function expireSessionfromUsername(id As String)

        Dim cookies As LiteCollection(Of RPCookie) = db.GetCollection(Of RPCookie)("cookies")
        cookies.EnsureIndex(Function(x) x.Username)
        Dim sessions As IEnumerable(Of RPCookie) = cookies.Find(Function(x) x.Username.Equals(id), 0, Integer.MaxValue)

        If sessions IsNot Nothing And sessions.Count > 0 Then
            cookies.Delete(sessions.ElementAtOrDefault(0).Id)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Same as expireSessionfromUsername but matched on SessionID.
    ''' </summary>
    Public Function expireSessionfromID(id As String)

        Dim cookies As LiteCollection(Of RPCookie) = db.GetCollection(Of RPCookie)("cookies")

        cookies.EnsureIndex(Function(x) x.SessionID)
        Dim sessions As IEnumerable(Of RPCookie) = cookies.Find(Function(x) x.SessionID.Equals(id), 0, Integer.MaxValue)

        If sessions IsNot Nothing And sessions.Count > 0 Then
            cookies.Delete(sessions.ElementAtOrDefault(0).Id)
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Loads the embedded index template, puts the machine's host name in the title and replaces
    ''' the logout button's content before returning the HTML.
    ''' </summary>
    Public Function sendIndexPageLoggedInString(rpuser As String) As String

        Dim user As tzduser = getUserFromCookie(rpuser)

        Dim doc As New HtmlAgilityPack.HtmlDocument()
        doc.Load(GetEmbeddedResource(".index.html"))


        Dim node As HtmlAgilityPack.HtmlNode = doc.DocumentNode.SelectSingleNode("//head/title")
        node.InnerHtml = System.Net.Dns.GetHostName

        node = doc.DocumentNode.SelectSingleNode("//button[@id='logout']")
        node.InnerHtml = "<i class=""fa fa-user"" aria-hidden=""true""></i> Logout<span class=""d-none d-sm-inline""></span>"


        Return doc.DocumentNode.OuterHtml
    End Function


    ''' <summary>
    ''' Loads the embedded login template, writes the error text into the error-message div and
    ''' replaces the form's class attribute with the two classes shown.
    ''' </summary>
    Public Function sendLoginFormError(sw As Stream, [error] As String)

        Dim doc As New HtmlAgilityPack.HtmlDocument()
        doc.Load(GetEmbeddedResource(".login.html"))


        Dim newnode As HtmlAgilityPack.HtmlNode = doc.DocumentNode.SelectSingleNode("//div[@id='error-message']")
        newnode.InnerHtml = [error]

        newnode = doc.DocumentNode.SelectSingleNode("//form[@id='frmLogin']")
        newnode.Attributes.Item("Class").Value = "login-form ahashakeheartache"


        Return doc.DocumentNode.OuterHtml
    End Function

    ''' <summary>
    ''' Shared, so it takes the database explicitly. It resolves the user in two steps, from
    ''' JSESSIONID to an unexpired session to the user record by username, and returns Nothing if
    ''' the cookie, the session or the user is missing.
    ''' </summary>
    Public Shared Function getUserFromSessionID(db As LiteDatabase, user As ExtendedCookie) As tzduser
        If user.cookie("JSESSIONID") IsNot Nothing Then
            Dim cookies As LiteCollection(Of RPCookie) = db.GetCollection(Of RPCookie)("cookies")

            cookies.EnsureIndex(Function(x) x.SessionID)

            Dim sessionID As String = user.cookie("JSESSIONID").Value
            Dim sessions As IEnumerable(Of RPCookie) = cookies.Find(Function(x) x.SessionID.Equals(sessionID) And x.isExpired = False, 0, Integer.MaxValue)
            If sessions IsNot Nothing And sessions.Count > 0 Then
                Dim users As LiteCollection(Of tzduser) = db.GetCollection(Of tzduser)("users")
                users.EnsureIndex(Function(x) x.Username)

                Dim username As String = sessions.ElementAtOrDefault(0).Username
                Dim matchingUsers As IEnumerable(Of tzduser) = users.Find(Function(x) x.Username.Equals(username), 0, Integer.MaxValue)
                If matchingUsers IsNot Nothing And matchingUsers.Count > 0 Then
                    Return matchingUsers.ElementAtOrDefault(0)
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Despite the name, it looks the user up by username and returns the first match or Nothing.
    ''' </summary>
    Public Function getUserFromCookie(user As String) As tzduser
        Dim users As LiteCollection(Of tzduser) = db.GetCollection(Of tzduser)("users")
        users.EnsureIndex(Function(x) x.Username)

        Dim matchingUsers As IEnumerable(Of tzduser) = users.Find(Function(x) x.Username.Equals(user), 0, Integer.MaxValue)
        If matchingUsers IsNot Nothing And matchingUsers.Count > 0 Then
            Return matchingUsers.ElementAtOrDefault(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike getTokenByUsername, this does not filter on isExpired, so an expired record can be
    ''' returned.
    ''' </summary>
    Public Function getTokenBySessionID(sessionsid As String) As RPCookie
        Dim cookies As LiteCollection(Of RPCookie) = db.GetCollection(Of RPCookie)("cookies")


        cookies.EnsureIndex(Function(x) x.SessionID)
        Dim sessions As IEnumerable(Of RPCookie) = cookies.Find(Function(x) x.SessionID.Equals(sessionsid), 0, Integer.MaxValue)
        If sessions IsNot Nothing And sessions.Count > 0 Then
            Return sessions.ElementAtOrDefault(0)
        End If
        Return Nothing
    End Function


    Public Function getTokenByUsername(user As String) As RPCookie
        Dim cookies As LiteCollection(Of RPCookie) = db.GetCollection(Of RPCookie)("cookies")

        cookies.EnsureIndex(Function(x) x.Username)
        ' Only unexpired records match; because processLogin expires older ones, this is normally
        ' the latest login's record.
        Dim sessions As IEnumerable(Of RPCookie) = cookies.Find(Function(x) x.Username.Equals(user) And x.isExpired = False, 0, Integer.MaxValue)
        If sessions IsNot Nothing And sessions.Count > 0 Then
            Return sessions.ElementAtOrDefault(0)
        End If
        Return Nothing
    End Function

End Class
