''' <summary>
''' OAuth 1.0a (HMAC-SHA1、暗証番号による認証) でTwitterのAPIにアクセスする。
''' My.Settings.ServerUrl が設定されていると、すべての要求と認証ページのURLはそのサーバに向かう。
''' </summary>
Public Class Auth
    ''' <summary>
    ''' These point at Twitter itself; when My.Settings.ServerUrl is set, ToServerUrl swaps their
    ''' scheme and host for that server and keeps the path.
    ''' </summary>
    Private Const REQUEST_TOKEN_URL As String = "https://api.twitter.com/oauth/request_token"
    Private Const AUTHORIZE_URL As String = "https://api.twitter.com/oauth/authorize"
    Private Const ACCESS_TOKEN_URL As String = "https://api.twitter.com/oauth/access_token"

    Private ConsumerKey As String
    Private ConsumerSecret As String
    ''' <summary>
    ''' These are empty until GetRequestToken fills them. GetAuthorizeUrl and GetAccessToken read
    ''' them, so GetRequestToken has to be called first.
    ''' </summary>
    Private RequestToken As String = ""
    Private RequestTokenSecret As String = ""

    ''' <summary>
    ''' These are empty until GetAccessToken or the six-argument constructor sets them. TweetGet and
    ''' TweetPost sign with this token, and with an empty token SignedRequest sends no oauth_token.
    ''' </summary>
    Public ReadOnly Property AccessToken As String = ""
    Public ReadOnly Property AccessTokenSecret As String = ""
    Public ReadOnly Property UserId As String = ""
    Public ReadOnly Property ScreenName As String = ""

    Public Sub New(ByVal consumerKey As String, ByVal consumerSecret As String)
        Me.ConsumerKey = consumerKey
        Me.ConsumerSecret = consumerSecret
    End Sub

    Public Sub New(ByVal consumerKey As String, ByVal consumerSecret As String, ByVal accessToken As String, ByVal accessTokenSecret As String, ByVal userId As String, ByVal screenName As String)
        Me.New(consumerKey, consumerSecret)
        _AccessToken = accessToken
        _AccessTokenSecret = accessTokenSecret
        _UserId = userId
        _ScreenName = screenName
    End Sub

    ''' <summary>
    ''' リクエストトークンを取得する。署名はコンシューマシークレットだけで行う。
    ''' </summary>
    Public Sub GetRequestToken()
        ' "oob" asks for the PIN flow instead of a redirect. A new dictionary is needed on each
        ' call, because SignedRequest adds the other oauth_ keys with Add, which throws on a key
        ' already present.
        Dim oauthDic As New Dictionary(Of String, String) From {{"oauth_callback", "oob"}}
        ' There is no token yet, so the signing key is only the encoded consumer secret followed
        ' by "&".
        Dim res = HttpUtility.ParseQueryString(SignedRequest("POST", REQUEST_TOKEN_URL, New Dictionary(Of String, String), oauthDic, "", ""))
        ' A key missing from the reply reads as Nothing from the NameValueCollection.
        RequestToken = res("oauth_token")
        RequestTokenSecret = res("oauth_token_secret")
    End Sub

    ''' <summary>
    ''' 暗証番号を表示する認証ページのURL
    ''' </summary>
    Public Function GetAuthorizeUrl() As String
        ' Called before GetRequestToken, this gives an empty oauth_token.
        Return ToServerUrl(AUTHORIZE_URL) + "?oauth_token=" + UrlEncode(RequestToken)
    End Function

    ''' <summary>
    ''' 暗証番号からアクセストークンを取得して、以後の要求に使う
    ''' </summary>
    ''' <param name="pin">認証ページに表示された暗証番号</param>
    Public Sub GetAccessToken(ByVal pin As String)
        ' Values in oauthDic are sent and signed as given, so the PIN is encoded here. The base
        ' string encodes it once more.
        Dim oauthDic As New Dictionary(Of String, String) From {{"oauth_verifier", UrlEncode(pin)}}
        Dim res = HttpUtility.ParseQueryString(SignedRequest("POST", ACCESS_TOKEN_URL, New Dictionary(Of String, String), oauthDic, RequestToken, RequestTokenSecret))
        _AccessToken = res("oauth_token")
        _AccessTokenSecret = res("oauth_token_secret")
        _UserId = res("user_id")
        _ScreenName = res("screen_name")
    End Sub

    ''' <summary>
    ''' RFC 3986 のパーセントエンコード (UTF-8、非予約文字以外は %XX)
    ''' </summary>
    Public Function UrlEncode(ByVal value As String) As String
        Return Uri.EscapeDataString(value)
    End Function

    ''' <summary>
    ''' 署名付きのGET。dicの値はエンコード済みのものをそのまま送る。
    ''' </summary>
    Public Function TweetGet(ByVal url As String, ByVal dic As Dictionary(Of String, String)) As String
        Return SignedRequest("GET", url, dic, New Dictionary(Of String, String), AccessToken, AccessTokenSecret)
    End Function

    ''' <summary>
    ''' 署名付きのPOST。dicの値はエンコード済みのものをそのまま本文に入れる。
    ''' </summary>
    Public Function TweetPost(ByVal url As String, ByVal dic As Dictionary(Of String, String)) As String
        Return SignedRequest("POST", url, dic, New Dictionary(Of String, String), AccessToken, AccessTokenSecret)
    End Function

    ''' <summary>
    ''' 認証なしのGET。dicの値はそのままクエリに入れる。
    ''' </summary>
    Public Function HttpGetNoUseAuth(ByVal url As String, ByVal dic As Dictionary(Of String, String)) As String
        ' Nothing is encoded or signed here, and an empty dic leaves the URL ending in "?".
        Return ReadResponse(WebRequest.Create(ToServerUrl(url) + "?" + JoinParameters(dic)))
    End Function

    Private Function ToServerUrl(ByVal url As String) As String
        If String.IsNullOrEmpty(My.Settings.ServerUrl) Then Return url
        Return My.Settings.ServerUrl.TrimEnd("/"c) + New Uri(url).PathAndQuery
    End Function

    Private Function JoinParameters(ByVal dic As Dictionary(Of String, String)) As String
        ' Keys and values are joined as stored, in the dictionary's order, so they must already be
        ' percent-encoded. An empty dictionary gives "".
        Return String.Join("&", dic.Select(Function(p) p.Key + "=" + p.Value))
    End Function

    ''' <summary>
    ''' RFC 5849 の署名 (HMAC-SHA1) をAuthorizationヘッダに付けて要求を送り、応答の本文を返す。
    ''' 失敗した要求はWebExceptionになる。
    ''' </summary>
    Private Function SignedRequest(ByVal method As String, ByVal url As String, ByVal dic As Dictionary(Of String, String), ByVal oauthDic As Dictionary(Of String, String), ByVal token As String, ByVal tokenSecret As String) As String
        ' This is taken before the oauth_ keys are added, so it holds only the caller's
        ' parameters, for the query or the body.
        Dim parameters As String = JoinParameters(dic)
        Dim baseString As String
        Dim req As HttpWebRequest
        ' The URL is rewritten before signing, so the signature covers the address the request
        ' really goes to.
        url = ToServerUrl(url)
        oauthDic.Add("oauth_consumer_key", UrlEncode(ConsumerKey))
        oauthDic.Add("oauth_nonce", Guid.NewGuid().ToString("N"))
        oauthDic.Add("oauth_signature_method", "HMAC-SHA1")
        oauthDic.Add("oauth_timestamp", DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString())
        If token <> "" Then oauthDic.Add("oauth_token", UrlEncode(token))
        oauthDic.Add("oauth_version", "1.0")
        ' 署名の基になる文字列: メソッド&URL&名前と値の順に並べたパラメータ
        baseString = method + "&" + UrlEncode(New Uri(url).GetLeftPart(UriPartial.Path)) + "&" +
            UrlEncode(String.Join("&", dic.Concat(oauthDic).OrderBy(Function(p) p.Key, StringComparer.Ordinal).ThenBy(Function(p) p.Value, StringComparer.Ordinal).Select(Function(p) p.Key + "=" + p.Value)))
        ' The base string above sorts all pairs by key, then value (ordinal), and encodes the
        ' joined text once more, so already-encoded values come out doubly encoded, as RFC 5849
        ' needs. The key is both encoded secrets joined by "&", e.g. "cs&ts", or "cs&" with no
        ' token.
        Using hmac As New HMACSHA1(Encoding.ASCII.GetBytes(UrlEncode(ConsumerSecret) + "&" + UrlEncode(tokenSecret)))
            ' The signature is added only after signing, so it is not part of its own base string.
            ' It is encoded because Base64 may hold "+", "/" and "=".
            oauthDic.Add("oauth_signature", UrlEncode(Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(baseString)))))
        End Using

        ' Only GET carries the parameters in the query. The base string took the URL without its
        ' query, so the parameters are counted there once, through dic.
        req = WebRequest.Create(If(method = "GET" And parameters <> "", url + "?" + parameters, url))
        req.Method = method
        ' Values go into the header as stored, already encoded, in the order they were added.
        req.Headers.Add("Authorization", "OAuth " + String.Join(", ", oauthDic.Select(Function(p) p.Key + "=""" + p.Value + """")))
        If method = "POST" Then
            ' The parameters are already percent-encoded, so UTF-8 gives the same bytes as ASCII
            ' here.
            Dim body() As Byte = Encoding.UTF8.GetBytes(parameters)
            req.ContentType = "application/x-www-form-urlencoded"
            Using stream = req.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using
        End If
        Return ReadResponse(req)
    End Function

    Private Function ReadResponse(ByVal req As WebRequest) As String
        ' Both the response and the reader are disposed once the whole body has been read.
        Using res = req.GetResponse(), sr As New StreamReader(res.GetResponseStream(), Encoding.UTF8)
            Return sr.ReadToEnd()
        End Using
    End Function
End Class
