''' <summary>
''' Stand-in (試験用の代わり) for the Twitter REST API 1.1 with its OAuth 1.0a PIN sign-in, and for
''' bit.ly's shorten call, which can't be reached from here. An HttpListener on 127.0.0.1 answers
''' only the calls TweetConsole makes, from the data it was started with; state lives in memory.
''' Every signed request's HMAC-SHA1 signature is checked over the URL received (401 when it fails
''' or the token is unknown).
''' </summary>
Public Class StandInServer
    ''' <summary>
    ''' users, statuses, lists, direct_messages, access_tokens and the keys: the whole state.
    ''' </summary>
    Public ReadOnly Data As JObject
    Public ReadOnly Url As String
    Private ReadOnly Listener As New HttpListener()
    ''' <summary>
    ''' request token → {token secret, PIN, account the authorize page signs in}
    ''' </summary>
    Private ReadOnly RequestTokens As New Dictionary(Of String, String())
    Private ReadOnly ShortLinks As New List(Of String)

    Public Sub New(ByVal data As JObject, ByVal port As Integer)
        Me.Data = data
        Url = "http://127.0.0.1:" & port
        Listener.Prefixes.Add(Url + "/")
        Listener.Start()
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Serve()
        Dim context As HttpListenerContext
        Do
            Try
                context = Listener.GetContext()
            Catch ex As Exception
                Exit Sub
            End Try
            SyncLock Data
                Respond(context)
            End SyncLock
        Loop
    End Sub

    Private Sub Respond(ByVal context As HttpListenerContext)
        Dim parameters = ParseParameters(context.Request.Url.Query.TrimStart("?"c))
        Dim body As String
        Using sr As New StreamReader(context.Request.InputStream, Encoding.UTF8)
            parameters.AddRange(ParseParameters(sr.ReadToEnd()))
        End Using
        context.Response.ContentType = "application/json; charset=utf-8"
        Try
            body = Answer(context, parameters)
        Catch ex As ApiError
            context.Response.StatusCode = ex.Status
            body = New JObject From {{"errors", New JArray(New JObject From {{"message", ex.Message}})}}.ToString()
        Catch ex As Exception
            context.Response.StatusCode = 500
            body = ex.Message
        End Try
        Dim bytes = Encoding.UTF8.GetBytes(body)
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Function Answer(ByVal context As HttpListenerContext, ByVal parameters As List(Of KeyValuePair(Of String, String))) As String
        Dim path = context.Request.Url.AbsolutePath
        Dim oauth As Dictionary(Of String, String)
        Dim token As String
        Dim issued() As String
        Dim access As JToken
        Dim [me] As String
        Select Case True
            Case path = "/shorten"
                context.Response.ContentType = "text/xml; charset=utf-8"
                Return Shorten(parameters)
            Case path.StartsWith("/s/")
                context.Response.Redirect(ShortLinks(CInt(path.Substring(3))))
                Return ""
            ' Unlike Twitter's page, which asks the user to sign in and approve, this one signs in
            ' the data's authorize_account at once and shows the PIN, with no signature check.
            Case path = "/oauth/authorize"
                issued = RequestTokenOf(Param(parameters, "oauth_token"))
                context.Response.ContentType = "text/html; charset=utf-8"
                Return String.Format("<html><body><p>{0} としてログインしました。</p><p>暗証番号: {1}</p></body></html>", issued(2), issued(1))
        End Select

        oauth = OAuthParameters(context.Request)
        token = If(oauth.ContainsKey("oauth_token"), oauth("oauth_token"), "")
        If path = "/oauth/request_token" Then
            CheckSignature(context.Request, parameters, oauth, "")
            token = NewSecret()
            ' The PIN is a random seven-digit number kept with the token. The token is dropped
            ' once it is traded for an access token.
            RequestTokens(token) = {NewSecret(), Random.Shared.Next(1000000, 10000000).ToString(), CStr(Data("authorize_account"))}
            Return String.Format("oauth_token={0}&oauth_token_secret={1}&oauth_callback_confirmed=true", token, RequestTokens(token)(0))
        ElseIf path = "/oauth/access_token" Then
            issued = RequestTokenOf(token)
            CheckSignature(context.Request, parameters, oauth, issued(0))
            If Not oauth.ContainsKey("oauth_verifier") OrElse oauth("oauth_verifier") <> issued(1) Then Throw New ApiError(401, "Invalid oauth_verifier")
            RequestTokens.Remove(token)
            access = New JObject From {{"token", NewSecret()}, {"secret", NewSecret()}, {"screen_name", issued(2)}}
            If Data("access_tokens") Is Nothing Then Data("access_tokens") = New JArray()
            CType(Data("access_tokens"), JArray).Add(access)
            Return String.Format("oauth_token={0}&oauth_token_secret={1}&user_id={2}&screen_name={3}", access("token"), access("secret"), FindUser(issued(2))("id_str"), issued(2))
        End If

        access = Data("access_tokens")?.FirstOrDefault(Function(t) CStr(t("token")) = token)
        If access Is Nothing Then Throw New ApiError(401, "Invalid or expired token")
        CheckSignature(context.Request, parameters, oauth, CStr(access("secret")))
        [me] = CStr(access("screen_name"))
        Return Api(context, path, parameters, [me])
    End Function

    ''' <summary>
    ''' The calls made with an access token, as the user [me].
    ''' </summary>
    Private Function Api(ByVal context As HttpListenerContext, ByVal path As String, ByVal parameters As List(Of KeyValuePair(Of String, String)), ByVal [me] As String) As String
        Dim status As JToken
        Dim list As JToken
        Dim name As String
        Dim words() As String
        Select Case True
            ' Every stored status is returned, not only those of the user and the accounts they
            ' follow, as on Twitter.
            Case path = "/1.1/statuses/home_timeline.json"
                Return Page(Statuses, parameters)
            Case path = "/1.1/statuses/user_timeline.json"
                name = If(Param(parameters, "screen_name"), [me])
                FindUser(name)
                Return Page(Statuses.Where(Function(s) Author(s) = name), parameters)
            ' Any status whose text holds "@" plus the name counts as a mention, matched
            ' case-sensitively as plain text, and this includes the user's own posts.
            Case path = "/1.1/statuses/mentions_timeline.json"
                Return Page(Statuses.Where(Function(s) CStr(s("text")).Contains("@" + [me])), parameters)
            Case path = "/1.1/statuses/retweets_of_me.json"
                Return Page(Statuses.Where(Function(s) Author(s) = [me] AndAlso Statuses.Any(Function(r) CStr(r("retweeted_status_id_str")) = CStr(s("id_str")))), parameters)
            Case path = "/1.1/statuses/update.json"
                status = AddStatus([me], Escape(Param(parameters, "status")))
                status("in_reply_to_status_id_str") = Param(parameters, "in_reply_to_status_id")
                Return status.ToString()
            Case path.StartsWith("/1.1/statuses/destroy/")
                status = FindStatus(path)
                If Author(status) <> [me] Then Throw New ApiError(403, "You may not delete another user's status.")
                status.Remove()
                Return status.ToString()
            Case path.StartsWith("/1.1/statuses/retweet/")
                status = FindStatus(path)
                If Statuses.Any(Function(r) Author(r) = [me] AndAlso CStr(r("retweeted_status_id_str")) = CStr(status("id_str"))) Then Throw New ApiError(403, "You have already retweeted this Tweet.")
                Dim retweet = AddStatus([me], "RT @" + Author(status) + ": " + CStr(status("text")))
                retweet("retweeted_status_id_str") = status("id_str")
                Return retweet.ToString()
            ' Each word must occur as a case-insensitive substring. Search operators such as OR or
            ' from: are not read.
            Case path = "/1.1/search/tweets.json"
                words = If(Param(parameters, "q"), "").Split({" "c, "+"c}, StringSplitOptions.RemoveEmptyEntries)
                Return New JObject From {{"statuses", JArray.Parse(Page(Statuses.Where(Function(s) words.All(Function(w) CStr(s("text")).Contains(w, StringComparison.OrdinalIgnoreCase))), parameters))}}.ToString()
            Case path = "/1.1/lists/list.json"
                Return New JArray(Data("lists").Where(Function(l) CStr(l("owner")) = [me]).Select(Function(l) New JObject From {
                    {"name", l("name")}, {"id_str", l("id_str")}, {"member_count", l("members").Count()}, {"description", l("description")}})).ToString()
            Case path = "/1.1/lists/statuses.json"
                list = Data("lists").FirstOrDefault(Function(l) CStr(l("id_str")) = Param(parameters, "list_id"))
                If list Is Nothing Then Throw New ApiError(404, "Sorry, that page does not exist.")
                Return Page(Statuses.Where(Function(s) list("members").Any(Function(m) CStr(m) = Author(s))), parameters)
            Case path = "/1.1/direct_messages/new.json"
                name = CStr(FindUser(Param(parameters, "screen_name"))("screen_name"))
                Dim message As New JObject From {{"id_str", NextId()}, {"text", Escape(Param(parameters, "text"))}, {"created_at", CreatedAt()},
                    {"sender_screen_name", [me]}, {"recipient_screen_name", name}}
                CType(Data("direct_messages"), JArray).Add(message)
                Return message.ToString()
            Case path = "/1.1/direct_messages.json"
                Return Page(Data("direct_messages").Where(Function(m) CStr(m("recipient_screen_name")) = [me]), parameters)
            Case path = "/1.1/direct_messages/sent.json"
                Return Page(Data("direct_messages").Where(Function(m) CStr(m("sender_screen_name")) = [me]), parameters)
            Case Regex.IsMatch(path, "^/1/[^/]+/[^/]+/members\.xml$")
                list = Data("lists").FirstOrDefault(Function(l) CStr(l("owner")) = [me] AndAlso CStr(l("name")) = Param(parameters, "list_id"))
                If list Is Nothing Then Throw New ApiError(404, "Sorry, that page does not exist.")
                name = CStr(FindUser(Param(parameters, "id"))("screen_name"))
                If Not list("members").Any(Function(m) CStr(m) = name) Then CType(list("members"), JArray).Add(name)
                context.Response.ContentType = "text/xml; charset=utf-8"
                Return New XElement("list", New XElement("name", list("name")), New XElement("member_count", list("members").Count())).ToString()
        End Select
        Throw New ApiError(404, "Sorry, that page does not exist.")
    End Function

    ''' <summary>
    ''' bit.ly's shorten call: one nodeKeyVal for each longUrl, in order; a wrong login or key gets
    ''' an error document with no results.
    ''' </summary>
    Private Function Shorten(ByVal parameters As List(Of KeyValuePair(Of String, String))) As String
        Dim results As New XElement("results")
        ' Short links point back at this server's /s/ path, which redirects to the stored long
        ' URL, rather than at bit.ly.
        If Param(parameters, "login") <> CStr(Data("bitly_login")) Or Param(parameters, "apiKey") <> CStr(Data("bitly_api_key")) Then
            Return New XElement("bitly", New XElement("errorCode", 203), New XElement("errorMessage", "INVALID_LOGIN"), New XElement("statusCode", "ERROR")).ToString()
        End If
        For Each longUrl In parameters.Where(Function(p) p.Key = "longUrl")
            ShortLinks.Add(longUrl.Value)
            results.Add(New XElement("nodeKeyVal", New XElement("nodeKey", longUrl.Value), New XElement("shortUrl", Url & "/s/" & (ShortLinks.Count - 1))))
        Next
        Return New XElement("bitly", New XElement("errorCode", 0), New XElement("statusCode", "OK"), results).ToString()
    End Function

    ''' <summary>
    ''' RFC 5849: the base string from the method, the URL received and every parameter but
    ''' oauth_signature, decoded, encoded again and sorted; signed with the consumer secret and the
    ''' token secret.
    ''' </summary>
    Private Sub CheckSignature(ByVal request As HttpListenerRequest, ByVal parameters As List(Of KeyValuePair(Of String, String)), ByVal oauth As Dictionary(Of String, String), ByVal tokenSecret As String)
        ' The timestamp and nonce only have to be present. Neither their age nor their reuse is
        ' checked, whereas Twitter rejects stale timestamps.
        For Each key In {"oauth_consumer_key", "oauth_nonce", "oauth_signature", "oauth_signature_method", "oauth_timestamp"}
            If Not oauth.ContainsKey(key) Then Throw New ApiError(401, "Missing " + key)
        Next
        If oauth("oauth_consumer_key") <> CStr(Data("consumer_key")) Or oauth("oauth_signature_method") <> "HMAC-SHA1" Then Throw New ApiError(401, "Invalid consumer key or signature method")
        Dim pairs = parameters.Concat(oauth.Where(Function(p) p.Key <> "oauth_signature")).
            Select(Function(p) Uri.EscapeDataString(p.Key) + "=" + Uri.EscapeDataString(p.Value)).OrderBy(Function(p) p, StringComparer.Ordinal)
        Dim baseString = request.HttpMethod + "&" + Uri.EscapeDataString(request.Url.GetLeftPart(UriPartial.Path)) + "&" + Uri.EscapeDataString(String.Join("&", pairs))
        Using hmac As New HMACSHA1(Encoding.ASCII.GetBytes(Uri.EscapeDataString(CStr(Data("consumer_secret"))) + "&" + Uri.EscapeDataString(tokenSecret)))
            If Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(baseString))) <> oauth("oauth_signature") Then
                Throw New ApiError(401, "Could not authenticate you.")
            End If
        End Using
    End Sub

    Private Shared Function OAuthParameters(ByVal request As HttpListenerRequest) As Dictionary(Of String, String)
        Dim header = If(request.Headers("Authorization"), "")
        If Not header.StartsWith("OAuth ") Then Throw New ApiError(401, "Missing OAuth header")
        Return Regex.Matches(header, "(\w+)=""([^""]*)""").Where(Function(m) m.Groups(1).Value <> "realm").
            ToDictionary(Function(m) m.Groups(1).Value, Function(m) Uri.UnescapeDataString(m.Groups(2).Value))
    End Function

    Private Shared Function ParseParameters(ByVal text As String) As List(Of KeyValuePair(Of String, String))
        Return text.Split("&"c, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Split("="c, 2)).
            Select(Function(p) New KeyValuePair(Of String, String)(Uri.UnescapeDataString(p(0)), Uri.UnescapeDataString(If(p.Length > 1, p(1), "")))).ToList()
    End Function

    Private Shared Function Param(ByVal parameters As List(Of KeyValuePair(Of String, String)), ByVal name As String) As String
        Return parameters.Where(Function(p) p.Key = name).Select(Function(p) p.Value).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Newest first; max_id keeps ids at or below it; count caps the page.
    ''' </summary>
    Private Shared Function Page(ByVal items As IEnumerable(Of JToken), ByVal parameters As List(Of KeyValuePair(Of String, String))) As String
        Dim maxId = Param(parameters, "max_id")
        Dim count = Param(parameters, "count")
        ' since_id is not read, and count is taken at any size, with no upper limit.
        items = items.OrderByDescending(Function(s) CLng(s("id_str"))).Where(Function(s) maxId Is Nothing OrElse CLng(s("id_str")) <= CLng(maxId))
        Return New JArray(If(count Is Nothing, items, items.Take(CInt(count)))).ToString()
    End Function

    Private ReadOnly Property Statuses As IEnumerable(Of JToken)
        Get
            Return Data("statuses").ToList()
        End Get
    End Property

    Private Shared Function Author(ByVal status As JToken) As String
        Return CStr(status("user")("screen_name"))
    End Function

    Private Function AddStatus(ByVal [me] As String, ByVal text As String) As JObject
        Dim status As New JObject From {{"id_str", NextId()}, {"text", text}, {"created_at", CreatedAt()}, {"user", New JObject From {{"screen_name", [me]}}}}
        CType(Data("statuses"), JArray).Add(status)
        Return status
    End Function

    Private Function FindStatus(ByVal path As String) As JToken
        Dim id = Regex.Match(path, "(\d+)\.json$").Groups(1).Value
        Dim status = Statuses.FirstOrDefault(Function(s) CStr(s("id_str")) = id)
        If status Is Nothing Then Throw New ApiError(404, "No status found with that ID.")
        Return status
    End Function

    Private Function FindUser(ByVal name As String) As JToken
        Dim user = Data("users").FirstOrDefault(Function(u) String.Equals(CStr(u("screen_name")), name, StringComparison.OrdinalIgnoreCase))
        If user Is Nothing Then Throw New ApiError(404, "User not found.")
        Return user
    End Function

    Private Function RequestTokenOf(ByVal token As String) As String()
        If token Is Nothing OrElse Not RequestTokens.ContainsKey(token) Then Throw New ApiError(401, "Invalid request token")
        Return RequestTokens(token)
    End Function

    Private Function NextId() As String
        Return (Data("statuses").Concat(Data("direct_messages")).Select(Function(s) CLng(s("id_str"))).DefaultIfEmpty(0).Max() + 1).ToString()
    End Function

    Private Shared Function NewSecret() As String
        Return Convert.ToHexString(RandomNumberGenerator.GetBytes(16)).ToLower()
    End Function

    Private Shared Function Escape(ByVal text As String) As String
        Return text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    Private Shared Function CreatedAt() As String
        Return DateTime.UtcNow.ToString("ddd MMM dd HH:mm:ss +0000 yyyy", CultureInfo.InvariantCulture)
    End Function
End Class

Public Class ApiError
    Inherits Exception
    Public ReadOnly Status As Integer

    Public Sub New(ByVal status As Integer, ByVal message As String)
        MyBase.New(message)
        Me.Status = status
    End Sub
End Class
