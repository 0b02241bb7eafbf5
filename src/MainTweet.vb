' Runs a console client for the Twitter REST API that either executes one command taken from the
' program arguments or loops on a prompt until exit. Main first obtains or restores OAuth tokens
' into the shared auth object, and every later request goes through it. ExecuteCommand lowercases
' the first word to pick an action and passes the remaining words to a reader, poster or list
' helper. Paged readers copy name, id, time and text of each post into parallel arrays and hand
' them to ShowConsoleFromJson, which steps through them by key and reports whether the caller
' should fetch the next older page by setting max_id. Outgoing text has its links rewritten by
' ShortURL, and each helper that calls auth.TweetGet or auth.TweetPost catches WebException,
' prints its message and pauses one second.
Imports System.Web
Imports System.Xml
Imports System.Net
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports TweetConsole.My
Module MainTweet
    Private Const TWITTER_READ_TWEET As String = "/r"                               '最新つぶやきを一件読み出します。
    Private Const TWITTER_READ_ALL_TWEET As String = "/ra"                          '最新つぶやきを指定した件数読み出します。
    Private Const TWITTER_READ_USER_TWEET As String = "/ru"                         '指定したユーザのつぶやきを一件読み出します。
    Private Const TWITTER_READ_ALL_USER_TWEET As String = "/rua"                    '指定したユーザの最新つぶやきを指定した件数読み出します。
    Private Const TWITTER_READ_MENTIONS As String = "/rm"                           '自分宛のつぶやきを読み出します。
    Private Const TWITTER_READ_ALL_MENTIONS As String = "/rma"                      '自分宛のつぶやきを最新200件一気に読み出します。
    Private Const TWITTER_TWEET As String = "/t"                                    'つぶやきを行います。
    Private Const TWITTER_DIRECT_MESSAGE As String = "/dm"                          'ダイレクトメッセージを送信します。
    Private Const TWITTER_RECEIPT_DIRECT_MESSAGE As String = "/rdm"                 'ダイレクトメッセージの受信メッセージを読み出します。       
    Private Const TWITTER_SEND_DIRECT_MESSAGE As String = "/sdm"                    'ダイレクトメッセージの送信メッセージを読み出します。
    Private Const TWITTER_LIST As String = "/li"                                    'リスト名一覧を表示します。
    Private Const TWITTER_READ_LIST As String = "/rli"                              '指定したリストのつぶやきを読み出します。
    Private Const TWITTER_READ_ALL_LIST As String = "/rlia"                         '指定したリストのつぶやきを最新200件一気に読み出します。
    Private Const TWITTER_POST_LIST As String = "/pli"                              '指定したユーザを指定したリストに登録します。
    Private Const TWITTER_READ_RETWEET_OF_ME As String = "/rto"                     'リツートされたつぶやきを表示します。
    Private Const TWITTER_TWEET_BY_RANDOM_TEXTFILE As String = "/rnd"               'テキストファイルからランダムでテキストの内容をつぶやきます。
    Private Const TWITTER_READ_SEARCH As String = "/s"                              '検索した結果表示されたつぶやきを読み出します。
    Private Const TWITTER_READ_ALL_SEARCH As String = "/sa"                         '検索した結果表示されたつぶやきを一気に読み出します。
    Private Const TWITTER_TWEET_BY_TEXTFILE As String = "/txt"                      'テキストファイルの内容をつぶやきます。
    Private Const TWITTER_CHANGE_USER As String = "/c"                              'ユーザを再設定します。
    Private Const TWITTER_READ_USERNAME As String = "/u"                            '現在設定されているユーザー名を表示します。
    ''' <summary>
    ''' Opens the interactive picker over the user's own recent posts, where D followed by Y deletes
    ''' the post currently shown.
    ''' </summary>
    Private Const TWITTER_DELETE_TWEET As String = "/d"
    Private Const TWITTER_EXIT As String = "exit"                                   'コンソールを終了します。
    Private Const TWITTER_HELP As String = "?"                                      'コマンドの説明を表示します。
    Private Const TWITTER_CONSOLE_CLEAR As String = "cls"                           'コンソール画面をクリアします。
    Private Const MAX_TWEET_COUNT As Integer = 140                                  'つぶやけるTweetの最大文字数です。
    Private Const TWITTER_READ_PAGE_LIMIT As Integer = 160
    ''' <summary>
    ''' Used as the page size for the retweets-of-me reader and /sa.
    ''' </summary>
    Private Const TWITTER_READ_SEARCH_PAGE_LIMIT As Integer = 100
    ''' <summary>
    ''' Largest count accepted by /ra and the page size sent by most timeline, mention, list and
    ''' direct-message readers. A larger /ra count falls back to 20 rather than being capped at this
    ''' value.
    ''' </summary>
    Private Const TWITTER_READ_LIMIT As Integer = 200
    Private Const TWITTER_READ_SEARCH_LIMIT As Integer = 150

    ''' <summary>
    ''' Shared OAuth client, assigned once in Main before any command runs. Every request helper and
    ''' SaveSettings use it, and /c re-authorizes this same instance in place instead of creating a
    ''' new one.
    ''' </summary>
    Private auth As Auth


    Sub Main(ByVal Args() As String)
        ' Registers the code-page encodings so that GetEncoding can return shift_jis on runtimes
        ' that ship only Unicode encodings; the prompt readers and the text-file encoding setting
        ' both depend on this having run first.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim ArgsCommand() As String
        ' Commands typed at the prompt are decoded as shift_jis instead of the console's default
        ' input encoding, so Japanese words reach the commands as typed.
        Dim sr As New System.IO.StreamReader(Console.OpenStandardInput, System.Text.Encoding.GetEncoding("shift_jis"))
        Dim InputCommand As String = ""

        ' With no stored access token the PIN authorization flow runs and writes the tokens to
        ' settings; otherwise the saved token pair, user id and screen name rebuild the client
        ' from settings.
        If String.IsNullOrEmpty(My.Settings.AccessToken) Then
            auth = New Auth(My.Settings.ConsumerKey, My.Settings.ConsumerSecret)
            SaveSettings()
        Else
            auth = New Auth(My.Settings.ConsumerKey, My.Settings.ConsumerSecret, My.Settings.AccessToken, My.Settings.AccessTokenSecret, My.Settings.UserId, My.Settings.ScreenName)
        End If

        ' No arguments starts the interactive prompt. With arguments, the words they form are
        ' treated as one command, run once, and the program then ends.
        If Args.Length = 0 Then
            Console.WriteLine("コマンドを入力してください。")
            Console.WriteLine("?を入力するとコマンドの説明が表示されます。")
            Do
                Console.Write("Twitter>")
                InputCommand = sr.ReadLine()
                ' Words are split on single spaces, so repeated spaces produce empty words. An
                ' empty line becomes a one-element array holding an empty string, which falls
                ' through to the usage message in ExecuteCommand.
                ArgsCommand = InputCommand.Split(" "c)
                ExecuteCommand(ArgsCommand)
            Loop Until InputCommand.ToLower = TWITTER_EXIT
        Else
            ExecuteCommand(Args)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches one command: element 0, lowercased, selects the action and later elements are its
    ''' arguments, rejoined with spaces where free text is expected or with plus signs for search
    ''' words. Argument problems print a hint, often with a one-second pause, and return to the
    ''' caller.
    ''' </summary>
    Private Sub ExecuteCommand(ByVal ArgsCommand() As String)
        ' A separate shift_jis reader used when /t is given no text and the post is typed at a
        ' follow-up prompt.
        Dim sr As New System.IO.StreamReader(Console.OpenStandardInput, System.Text.Encoding.GetEncoding("shift_jis"))
        Dim limit As Integer
        Dim TweetContext As String

        ' Command words match case-insensitively because only the first word is lowercased here;
        ' arguments such as user names, list names and file paths keep their case.
        Select Case ArgsCommand(0).ToLower
            Case TWITTER_READ_TWEET, TWITTER_READ_ALL_TWEET
                ' Count for /ra: 20 when omitted, the given number when it is at most
                ' TWITTER_READ_LIMIT, and 20 again when larger. For example /ra 50 reads 50 posts
                ' and /ra 500 reads 20. A non-numeric count prints usage and returns.
                If ArgsCommand.Length = 1 Then
                    limit = 20
                Else
                    If Not (IsNumeric(ArgsCommand(1))) Then
                        Console.WriteLine("コマンドラインオプションの指定方法が間違っています。")
                        Console.WriteLine("?を入力してヘルプを確認してください。")
                        Exit Sub
                    Else
                        If CInt(ArgsCommand(1)) <= TWITTER_READ_LIMIT Then
                            limit = CInt(ArgsCommand(1))
                        Else
                            limit = 20
                        End If
                    End If
                End If
                ' /r ignores the count and pages through the home timeline interactively; only /ra
                ' passes the computed limit on.
                Select Case ArgsCommand(0).ToLower
                    Case TWITTER_READ_TWEET
                        ReadHomeTLTweet()
                    Case TWITTER_READ_ALL_TWEET
                        ReadALLHomeTLTweet(limit)
                End Select
            ' /ru with no name passes an empty string, which keeps screen_name out of the request,
            ' so the help text's own-timeline case applies.
            Case TWITTER_READ_USER_TWEET
                If ArgsCommand.Length = 1 Then
                    ReadUserTweet("")
                Else
                    ReadUserTweet(ArgsCommand(1))
                End If
            ' /rua always asks for TWITTER_READ_LIMIT posts; it reads no count argument, only an
            ' optional user name.
            Case TWITTER_READ_ALL_USER_TWEET
                If ArgsCommand.Length = 1 Then
                    ReadALLUserTweet(TWITTER_READ_LIMIT, "")
                Else
                    ReadALLUserTweet(TWITTER_READ_LIMIT, ArgsCommand(1))
                End If
            Case TWITTER_LIST
                ReadListName()
            Case TWITTER_READ_LIST
                If ArgsCommand.Length > 1 Then
                    ReadListTL(ArgsCommand(1))
                Else
                    Console.WriteLine("リスト名を指定してください。")
                End If
            Case TWITTER_READ_ALL_LIST
                If ArgsCommand.Length > 1 Then
                    ReadALLListTL(ArgsCommand(1))
                Else
                    Console.WriteLine("リスト名を指定してください。")
                End If
            ' /d fetches up to TWITTER_READ_LIMIT of the user's own posts into the delete picker;
            ' it takes no arguments.
            Case TWITTER_DELETE_TWEET
                ReadDeleteTweet(TWITTER_READ_LIMIT)
            Case TWITTER_READ_MENTIONS
                ReadMentionsTweet()
            Case TWITTER_READ_ALL_MENTIONS
                ReadMentionsAllTweet()
            Case TWITTER_READ_RETWEET_OF_ME
                ReadRetweetOfMe()
            Case TWITTER_TWEET
                ' With no text after /t the post is read from a prompt. There, an empty or blank
                ' entry is refused, as is one longer than MAX_TWEET_COUNT after shortening.
                If ArgsCommand.Length = 1 Then
                    Console.Write("つぶやきを入力:")
                    TweetContext = sr.ReadLine
                    ' Links are shortened before the length is checked, so a message that is over
                    ' the limit only because of a long URL can still pass once its URL is
                    ' replaced.
                    TweetContext = ShortURL(TweetContext)
                    If (Trim(TweetContext) <> "" And (TweetContext.Length <= MAX_TWEET_COUNT)) Then
                        PostTweet(TweetContext, "", "")
                    Else
                        Console.WriteLine("つぶやきに失敗しました！つぶやきを入力していないか、140文字以上になっていないか確認してください。")
                        Threading.Thread.Sleep(1000)
                    End If
                Else
                    ' Words after /t are rejoined with single spaces, shortened, and then only
                    ' their length is checked before posting.
                    TweetContext = String.Join(" ", ArgsCommand, 1, ArgsCommand.Length - 1)
                    TweetContext = ShortURL(TweetContext)
                    If TweetContext.Length <= MAX_TWEET_COUNT Then
                        PostTweet(TweetContext, "", "")
                    Else
                        Console.WriteLine("つぶやきに失敗しました！つぶやきを入力していないか、140文字以上になっていないか確認してください。")
                        Threading.Thread.Sleep(1000)
                    End If
                End If
            ' Three forms are accepted: /txt path posts every line, /txt N path posts line N, and
            ' /txt /rnd path posts a random line. The whole remainder is first tried as a path so
            ' that a path containing spaces works for the all-lines form.
            Case TWITTER_TWEET_BY_TEXTFILE
                TweetContext = String.Join(" ", ArgsCommand, 1, ArgsCommand.Length - 1)
                If File.Exists(TweetContext) Then
                    PostTweetByALLTextFile(TweetContext)
                Else
                    ' When the remainder is not an existing file, the second word is taken as the
                    ' selector and the words after it as the path. With only one argument the path
                    ' is empty, File.Exists returns False and the not-found message is printed.
                    TweetContext = If(ArgsCommand.Length > 2, String.Join(" ", ArgsCommand, 2, ArgsCommand.Length - 2), "")
                    If (File.Exists(TweetContext)) Then
                        ' A numeric selector is a 1-based line number. The /rnd word is passed as
                        ' 0, which PostTweetByTextFile treats as a random pick, so /txt 0 path
                        ' also picks at random.
                        If IsNumeric(ArgsCommand(1)) Then
                            Call PostTweetByTextFile(TweetContext, CInt(ArgsCommand(1)))
                        ElseIf ArgsCommand(1) = TWITTER_TWEET_BY_RANDOM_TEXTFILE Then
                            Call PostTweetByTextFile(TweetContext, 0)
                        Else
                            Console.WriteLine("引数の指定が間違っています。ヘルプで確認してください。")
                            Threading.Thread.Sleep(1000)
                        End If
                    Else
                        Console.WriteLine("テキストファイルが見つかりません。")
                        Threading.Thread.Sleep(1000)
                    End If
                End If
            ' /dm needs a recipient and at least one message word. The words after the recipient
            ' are rejoined and checked against MAX_TWEET_COUNT here, before SendDirectMessage
            ' shortens their links.
            Case TWITTER_DIRECT_MESSAGE
                If ArgsCommand.Length < 3 Then
                    Console.WriteLine("引数の指定が間違っています。ヘルプで確認してください。")
                    Threading.Thread.Sleep(1000)
                Else
                    TweetContext = String.Join(" ", ArgsCommand, 2, ArgsCommand.Length - 2)
                    If TweetContext.Length <= MAX_TWEET_COUNT Then
                        SendDirectMessage(ArgsCommand(1), TweetContext)
                    Else
                        Console.WriteLine("メッセージの内容は140文字以内にしてください。")
                    End If
                End If
            ' /pli takes the user name first and the list name second, in the same order as
            ' PostList's parameters.
            Case TWITTER_POST_LIST
                If ArgsCommand.Length < 3 Then
                    Console.WriteLine("引数の指定が間違っています。ヘルプで確認してください。")
                    Threading.Thread.Sleep(1000)
                Else
                    PostList(ArgsCommand(1), ArgsCommand(2))
                End If
            Case TWITTER_RECEIPT_DIRECT_MESSAGE
                ReadDirectMessage()
            Case TWITTER_SEND_DIRECT_MESSAGE
                ReadSentDirectMessage()
            ' /c reruns the PIN flow on the existing auth object and overwrites the stored tokens
            ' and identity only when the exchange succeeds.
            Case TWITTER_CHANGE_USER
                SaveSettings()
            Case TWITTER_READ_USERNAME
                ' Shows the screen name stored in settings by the last successful authorization,
                ' not one fetched from the server.
                Console.WriteLine("現在のユーザ名:{0}", My.Settings.ScreenName)
            Case TWITTER_READ_SEARCH
                If ArgsCommand.Length = 1 Then
                    Console.WriteLine("検索ワードを指定してください。")
                Else
                    ' Search words are joined with plus signs into one query string for
                    ' SearchTweet, which encodes it before sending.
                    TweetContext = String.Join("+", ArgsCommand, 1, ArgsCommand.Length - 1)
                    SearchTweet(TweetContext)
                End If
            Case TWITTER_READ_ALL_SEARCH
                If ArgsCommand.Length = 1 Then
                    Console.WriteLine("検索ワードを指定してください。")
                Else
                    TweetContext = String.Join("+", ArgsCommand, 1, ArgsCommand.Length - 1)
                    SearchALLTweet(TweetContext)
                End If
            Case TWITTER_CONSOLE_CLEAR
                Console.Clear()
            Case TWITTER_HELP
                ShowHelp()
            ' exit does nothing here; the interactive loop in Main checks for it after this
            ' returns, and a command-line exit simply ends the program.
            Case TWITTER_EXIT
                Exit Sub
            Case Else
                Console.WriteLine("コマンドラインオプションの指定方法が間違っています。")
                Console.WriteLine("?を入力してヘルプを確認してください。")
        End Select
    End Sub

    ''' <summary>
    ''' Prints usage text built from the command constants, so changing a command word also changes
    ''' what the help shows.
    ''' </summary>
    Private Sub ShowHelp()
        Console.WriteLine("※コマンドラインオプションの説明" + vbNewLine)
        Console.WriteLine("[つぶやき関連の機能]")
        Console.WriteLine("{0} [つぶやきたい内容] つぶやきたい内容を投稿することができます。", TWITTER_TWEET)
        Console.WriteLine("  URLは自動的に短縮URLに短縮されます。" + vbNewLine)
        Console.WriteLine("{0} [行数 or " + TWITTER_TWEET_BY_RANDOM_TEXTFILE + "]  [テキストファイルのパス] ", TWITTER_TWEET_BY_TEXTFILE)
        Console.WriteLine("  テキストファイルからテキストをを読み出して投稿します。")
        Console.WriteLine("  行数を指定すると指定した行のテキストを投稿。")
        Console.WriteLine("  " + TWITTER_TWEET_BY_RANDOM_TEXTFILE + " オプションを指定するとランダムで行を選択して投稿。")
        Console.WriteLine("  行数を省略するとテキストファイルの全テキストが")
        Console.WriteLine("  1行ずつ改行ごとに分割されて投稿されます。空白行は無視されます。" + vbNewLine)
        Console.WriteLine("{0} 最新のつぶやきを一件ずつ読み出します。" + vbNewLine, TWITTER_READ_TWEET)
        Console.WriteLine("{0} [読み出す件数]  最新のつぶやきを指定した件数を一気に読み出します。", TWITTER_READ_ALL_TWEET)
        Console.WriteLine("  読み出す件数は最大200件まで指定できます。")
        Console.WriteLine("  読み出す件数を省略すると20件読みだします。" + vbNewLine)
        Console.WriteLine("{0} [ユーザ名] ユーザ名で指定したユーザのつぶやきを一件ずつ読み出します。", TWITTER_READ_USER_TWEET)
        Console.WriteLine("  ユーザ名を省略すると自分のつぶやきが読み出されます。" + vbNewLine)
        Console.WriteLine("{0} [ユーザ名] ユーザ名で指定したユーザのつぶやき最新200件一気に読み出します。", TWITTER_READ_ALL_USER_TWEET)
        Console.WriteLine("  ユーザ名を省略すると自分のつぶやきが読み出されます。" + vbNewLine)
        Console.WriteLine("{0} 自分宛のつぶやき一件ずつ読み出します。" + vbNewLine, TWITTER_READ_MENTIONS)
        Console.WriteLine("{0} 自分宛のつぶやき最新200件一気に読み出します。" + vbNewLine, TWITTER_READ_ALL_MENTIONS)
        Console.WriteLine("{0} つぶやいた内容を削除することができます。", TWITTER_DELETE_TWEET)
        Console.WriteLine("  自分のつぶやきが表示されるので削除するつぶやきを選択してDキーを押すとそのつぶやきを削除できます。" + vbNewLine)
        Console.WriteLine("[リツイート関連の機能]")
        Console.WriteLine("{0} 自分のつぶやきでリツイートされたつぶやきを一件ずつ読みだします。" + vbNewLine, TWITTER_READ_RETWEET_OF_ME)
        Console.WriteLine("[検索関連の機能]")
        Console.WriteLine("{0} [検索キーワード] 検索キーワードに合致するつぶやきを検索します。", TWITTER_READ_SEARCH)
        Console.WriteLine("  複数のキーワードを指定することもできます。" + vbNewLine)
        Console.WriteLine("{0} [検索キーワード] 検索キーワードの合致するつぶやき最新100件一気に読み出します。" + vbNewLine, TWITTER_READ_ALL_SEARCH)
        Console.WriteLine("[ダイレクトメッセージ関連の機能]")
        Console.WriteLine("{0} [ユーザ名] [メッセージ] 指定したユーザ名にダイレクトメッセージを送ります。" + vbNewLine, TWITTER_DIRECT_MESSAGE)
        Console.WriteLine("{0} 受信したダイレクトメッセージを一件ずつ読みだします。" + vbNewLine, TWITTER_RECEIPT_DIRECT_MESSAGE)
        Console.WriteLine("{0} 送信済みのダイレクトメッセージを一件ずつ読みだします。" + vbNewLine, TWITTER_SEND_DIRECT_MESSAGE)
        Console.WriteLine("[リスト関連の機能]")
        Console.WriteLine("{0} 自分が作成したリスト名一覧を読みだします。" + vbNewLine, TWITTER_LIST)
        Console.WriteLine("{0} [リスト名] 指定したリスト名に登録しているユーザのつぶやきをを一件ずつ読みだします。" + vbNewLine, TWITTER_READ_LIST)
        Console.WriteLine("{0} [リスト名] 指定したリスト名に登録しているユーザのつぶやき最新200件を一気に読みだします。" + vbNewLine, TWITTER_READ_ALL_LIST)
        Console.WriteLine("{0} [ユーザ名] [リスト名] 指定したユーザを指定したリスト名に登録します。" + vbNewLine, TWITTER_POST_LIST)
        Console.WriteLine("[その他機能]")
        Console.WriteLine("{0} ユーザを変更することができます。" + vbNewLine, TWITTER_CHANGE_USER)
        Console.WriteLine("{0} 現在、設定されているユーザを確認することができます。" + vbNewLine, TWITTER_READ_USERNAME)
        Console.WriteLine("{0} 画面表示をクリアすることができます。" + vbNewLine, TWITTER_CONSOLE_CLEAR)
        Console.WriteLine("{0} 対話モードを終了します。" + vbNewLine, TWITTER_EXIT)
    End Sub


    ''' <summary>
    ''' AccessToken、AccessTokenSecret、UserId、ScreenNameを取得して保存する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveSettings()
        Dim pin As String
        ' The request token is obtained first, and GetAuthorizeUrl and GetAccessToken are called
        ' later on the same auth object. This call sits outside the Try, so a WebException here is
        ' not caught by this method.
        auth.GetRequestToken()
        Try
            Console.WriteLine("Twitterにアクセスして暗証番号を取得してください。")
            Console.Write("暗証番号:")
            Threading.Thread.Sleep(1000)
            ' Opens the authorize page with the shell's default handler. UseShellExecute must be
            ' set because .NET Core defaults it to False, which would try to run the URL as a
            ' program.
            System.Diagnostics.Process.Start(New ProcessStartInfo(auth.GetAuthorizeUrl()) With {.UseShellExecute = True})
            pin = Console.ReadLine.Trim()
            auth.GetAccessToken(pin)
            ' Settings are written only after GetAccessToken returns, so a rejected PIN leaves the
            ' previously stored tokens, user id and screen name as they were.
            My.Settings.AccessToken = auth.AccessToken
            My.Settings.AccessTokenSecret = auth.AccessTokenSecret
            My.Settings.UserId = auth.UserId
            My.Settings.ScreenName = auth.ScreenName
            My.Settings.Save()
        Catch ex As WebException
            Console.WriteLine("暗証番号が間違っています。正しく入力してください。")
            Threading.Thread.Sleep(1000)
        End Try
    End Sub

    ''' <summary>
    ''' つぶやきを投稿する
    ''' </summary>
    ''' <param name="twtMessage"></param>
    ''' <param name="ConsoleMessage"></param>
    ''' <remarks></remarks>
    Private Sub PostTweet(ByVal twtMessage As String, ByVal ConsoleMessage As String, ByVal StatusId As String)
        Dim postDic As New Dictionary(Of String, String)
        Dim messageEncode As String
        Dim staId As String
        ' Both values are URL-encoded here before they go into the parameter dictionary, so
        ' auth.TweetPost receives them already encoded.
        messageEncode = auth.UrlEncode(twtMessage)
        staId = auth.UrlEncode(StatusId)
        Try
            ' An empty StatusId posts a plain tweet; a non-empty one adds in_reply_to_status_id,
            ' which is how key 0 in ShowConsoleFromJson turns a post into a reply.
            If StatusId <> "" Then
                postDic.Add("in_reply_to_status_id", staId)
            End If
            postDic.Add("status", messageEncode)
            auth.TweetPost("https://api.twitter.com/1.1/statuses/update.json", postDic)
            Console.WriteLine("つぶやきました!" + ConsoleMessage)
            Threading.Thread.Sleep(1000)
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
        End Try
    End Sub

    ''' <summary>
    ''' 指定したファイルの指定した行のtxtをつぶやく
    ''' </summary>
    ''' <param name="FilePath"></param>
    ''' <param name="SelectRow"></param>
    ''' <remarks></remarks>
    Private Sub PostTweetByTextFile(ByRef FilePath As String, ByVal SelectRow As Integer)
        ' The file's encoding comes from the TextEncordingName setting, which has to name an
        ' encoding GetEncoding accepts; with the code-page provider registered in Main, shift_jis
        ' is one such name.
        Dim TextEncording As Encoding = System.Text.Encoding.GetEncoding(My.Settings.TextEncordingName)
        Dim TweetText() As String
        Dim rand As Random
        Dim RandRow As Integer
        TweetText = IO.File.ReadAllLines(FilePath, TextEncording)
        rand = New Random()
        ' The random index is drawn even when a line number is given. Next(n) returns 0 through
        ' n-1, and Next(0) returns 0, so an empty file does not fail here and is rejected by the
        ' check below.
        RandRow = rand.Next(TweetText.Length)
        ' SelectRow counts from 1, so a value equal to the line count selects the last line. An
        ' empty file has no line to pick, not even at random.
        If SelectRow > TweetText.Length Or TweetText.Length = 0 Then
            Console.WriteLine("行数の指定がテキストファイルの行数を超えています。")
            Threading.Thread.Sleep(1000)
            Exit Sub
        ElseIf SelectRow <> 0 Then
            ' Line N is array element N-1. For SelectRow 3, the third line is shortened, checked
            ' for length and blankness, and posted with the note :3行目.
            TweetText(SelectRow - 1) = ShortURL(TweetText(SelectRow - 1))
            ' A selected line that is blank, or too long after shortening, is skipped without any
            ' message.
            If TweetText(SelectRow - 1).Length <= MAX_TWEET_COUNT And (Trim(TweetText(SelectRow - 1)) <> "") Then
                PostTweet(TweetText(SelectRow - 1), ":" + SelectRow.ToString + "行目", "")
            End If
        Else
            TweetText(RandRow) = ShortURL(TweetText(RandRow))
            If TweetText(RandRow).Length <= MAX_TWEET_COUNT And (Trim(TweetText(RandRow)) <> "") Then
                PostTweet(TweetText(RandRow), ":" + (RandRow + 1).ToString + "行目", "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' 指定したファイルの全行のテキストをつぶやく
    ''' </summary>
    ''' <param name="FilePath"></param>
    ''' <remarks></remarks>
    Private Sub PostTweetByALLTextFile(ByVal FilePath As String)
        Dim TextEncording As Encoding = System.Text.Encoding.GetEncoding(My.Settings.TextEncordingName)
        Dim TweetText() As String
        TweetText = IO.File.ReadAllLines(FilePath, TextEncording)
        Console.WriteLine("テキストファイルの文字を改行ごとに分割してつぶやきます。")
        Console.WriteLine("1行の文字数が{0}文字を超えるとつぶやきが投稿されないので注意してください。", MAX_TWEET_COUNT)
        Console.WriteLine("テキストの量が多いと処理に時間がかかります。")
        Console.WriteLine("処理を中断するにはCtrl+Cキーを押してください。" + vbNewLine)
        ' The two-second pause gives time to read the warnings above and press Ctrl+C before the
        ' first post is sent.
        Threading.Thread.Sleep(2000)
        ' Lines are posted in file order with one PostTweet call each, so each posted line is
        ' followed by that method's one-second pause. Blank and over-length lines are skipped
        ' silently, but the line numbers in later notes still count them.
        For i = 0 To TweetText.Length - 1
            TweetText(i) = ShortURL(TweetText(i))
            If TweetText(i).Length <= MAX_TWEET_COUNT And (Trim(TweetText(i)) <> "") Then
                PostTweet(TweetText(i), ":" + (i + 1).ToString + "行目", "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' つぶやきIDを指定して自分のつぶやきを削除する
    ''' </summary>
    ''' <param name="DeleteId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DeleteTweet(ByVal DeleteId As String) As Boolean
        Dim postDic As New Dictionary(Of String, String)
        Dim IdEncode As String
        Dim Url As String
        ' Returns True after the delete request succeeds and False after printing the WebException
        ' message; ReadDeleteTweet relies on the messages printed here rather than on the result.
        Try
            Console.WriteLine("しばらくお待ちください…" + vbNewLine)
            ' The id goes into the URL path, so it is encoded with HttpUtility and the POST
            ' dictionary stays empty.
            IdEncode = HttpUtility.UrlEncode(DeleteId)
            Url = String.Format("https://api.twitter.com/1.1/statuses/destroy/{0}.json", IdEncode)
            auth.TweetPost(Url, postDic)
            Console.WriteLine("つぶやきを削除しました！")
            Threading.Thread.Sleep(1000)
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' つぶやきをお気に入りに登録して
    ''' </summary>
    ''' <param name="FavoriteId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateFavorite(ByVal FavoriteId As String) As Boolean
        Dim postDic As New Dictionary(Of String, String)
        Try
            Console.WriteLine("しばらくお待ちください…" + vbNewLine)
            ' The id goes into the form body as given, without the URL encoding that PostTweet and
            ' SendDirectMessage apply to their values before calling auth.TweetPost.
            postDic.Add("id", FavoriteId)
            auth.TweetPost("https://api.twitter.com/1.1/favorites/create.json", postDic)
            Console.WriteLine("お気に入りに登録しました！")
            Threading.Thread.Sleep(1000)
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' リツイートする
    ''' </summary>
    ''' <param name="StatusId"></param>
    ''' <remarks></remarks>
    Private Sub ReTweet(ByVal StatusId As String)
        Dim postDic As New Dictionary(Of String, String)
        Dim staId As String
        Dim Url As String
        ' The status id is placed in the URL path, so it is encoded with HttpUtility and the POST
        ' body stays empty.
        staId = HttpUtility.UrlEncode(StatusId)
        Url = String.Format("https://api.twitter.com/1.1/statuses/retweet/{0}.json", staId)
        Try
            auth.TweetPost(Url, postDic)
            Console.WriteLine("リツイートしました!")
            Threading.Thread.Sleep(1000)
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
        End Try
    End Sub


    ''' <summary>
    ''' Pages backwards through the home timeline. Each page of up to TWITTER_READ_LIMIT posts is
    ''' shown one at a time by ShowConsoleFromJson, and when the user steps past the last post the
    ''' next older page is requested. Esc ends the loop, and an empty page, including the first one,
    ''' ends the function.
    ''' </summary>
    Private Function ReadHomeTLTweet() As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim screen_name() As String
        Dim id_str() As String
        Dim created_at() As String
        Dim text() As String
        Dim JsonString As String
        Dim JsonJToken As JToken
        Try
            ' The Integer constant is stored in a Dictionary(Of String, String), so it is
            ' converted to its string form, here 200, as it is added.
            getDic.Add("count", TWITTER_READ_LIMIT)
            Do
                Console.WriteLine("しばらくお待ちください…" + vbNewLine)
                JsonString = auth.TweetGet("https://api.twitter.com/1.1/statuses/home_timeline.json", getDic)
                ' The response is a JSON array of posts, and Count gives its length, which sizes
                ' all four parallel arrays below.
                JsonJToken = JToken.Parse(JsonString)
                If JsonJToken.Count = 0 Then Exit Function
                ReDim screen_name(JsonJToken.Count - 1)
                ReDim id_str(JsonJToken.Count - 1)
                ReDim created_at(JsonJToken.Count - 1)
                ReDim text(JsonJToken.Count - 1)
                For i = 0 To JsonJToken.Count - 1
                    ' Each SelectToken path uses the array index, so element i of every array
                    ' describes the same post; ShowConsoleFromJson depends on that alignment.
                    screen_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].user.screen_name"))
                    id_str(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].id_str"))
                    created_at(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].created_at"))
                    text(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].text"))
                Next
                If Not (ShowConsoleFromJson(screen_name, created_at, text, id_str)) Then
                    Exit Do
                Else
                    If getDic.ContainsKey("max_id") Then
                        ' max_id keeps the id itself, so one below the last post shown starts the
                        ' next page.
                        getDic("max_id") = CStr(CLng(id_str(JsonJToken.Count - 1)) - 1)
                    Else
                        ' For example, if the last post on the page has id 1000, the next request
                        ' asks for max_id 999, so that post is not shown twice. CLng is used
                        ' because ids exceed the Integer range.
                        getDic.Add("max_id", CStr(CLng(id_str(JsonJToken.Count - 1)) - 1))
                    End If
                End If
            Loop
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' つぶやきを読み出す
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <remarks></remarks>
    Private Function ReadUserTweet(ByVal UserName As String) As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim screen_name() As String
        Dim id_str() As String
        Dim created_at() As String
        Dim text() As String
        Dim JsonString As String
        Dim JsonJToken As JToken
        Try
            getDic.Add("count", TWITTER_READ_LIMIT)
            ' screen_name is sent only for a non-empty name. It stays in getDic for every later
            ' page alongside count and the changing max_id.
            If UserName <> "" Then
                getDic.Add("screen_name", auth.UrlEncode(UserName))
            End If
            Do
                Console.WriteLine("しばらくお待ちください…" + vbNewLine)
                JsonString = auth.TweetGet("https://api.twitter.com/1.1/statuses/user_timeline.json", getDic)
                JsonJToken = JToken.Parse(JsonString)
                If JsonJToken.Count = 0 Then Exit Function
                ReDim screen_name(JsonJToken.Count - 1)
                ReDim id_str(JsonJToken.Count - 1)
                ReDim created_at(JsonJToken.Count - 1)
                ReDim text(JsonJToken.Count - 1)
                For i = 0 To JsonJToken.Count - 1
                    screen_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].user.screen_name"))
                    id_str(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].id_str"))
                    created_at(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].created_at"))
                    text(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].text"))
                Next
                If Not (ShowConsoleFromJson(screen_name, created_at, text, id_str)) Then
                    Exit Do
                Else
                    If getDic.ContainsKey("max_id") Then
                        ' Same paging rule as the home timeline reader: each later request is
                        ' bounded to ids below the last post shown.
                        getDic("max_id") = CStr(CLng(id_str(JsonJToken.Count - 1)) - 1)
                    Else
                        getDic.Add("max_id", CStr(CLng(id_str(JsonJToken.Count - 1)) - 1))
                    End If
                End If
            Loop
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 自分宛のつぶやきを読み出す
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ReadMentionsTweet() As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim screen_name() As String
        Dim id_str() As String
        Dim created_at() As String
        Dim text() As String
        Dim JsonString As String
        Dim JsonJToken As JToken
        Try
            getDic.Add("count", TWITTER_READ_LIMIT)
            Do
                Console.WriteLine("しばらくお待ちください…" + vbNewLine)
                ' Same fetch, show and page loop as ReadHomeTLTweet, against the mentions
                ' timeline.
                JsonString = auth.TweetGet("https://api.twitter.com/1.1/statuses/mentions_timeline.json", getDic)
                JsonJToken = JToken.Parse(JsonString)
                If JsonJToken.Count = 0 Then Exit Function
                ReDim screen_name(JsonJToken.Count - 1)
                ReDim id_str(JsonJToken.Count - 1)
                ReDim created_at(JsonJToken.Count - 1)
                ReDim text(JsonJToken.Count - 1)
                For i = 0 To JsonJToken.Count - 1
                    screen_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].user.screen_name"))
                    id_str(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].id_str"))
                    created_at(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].created_at"))
                    text(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].text"))
                Next
                If Not (ShowConsoleFromJson(screen_name, created_at, text, id_str)) Then
                    Exit Do
                Else
                    If getDic.ContainsKey("max_id") Then
                        getDic("max_id") = CStr(CLng(id_str(JsonJToken.Count - 1)) - 1)
                    Else
                        getDic.Add("max_id", CStr(CLng(id_str(JsonJToken.Count - 1)) - 1))
                    End If
                End If
            Loop
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 自分のTweetをリツートした人のTweetを表示する
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ReadRetweetOfMe() As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim screen_name() As String
        Dim id_str() As String
        Dim created_at() As String
        Dim text() As String
        Dim JsonString As String
        Dim JsonJToken As JToken
        Try
            ' Pages here hold up to TWITTER_READ_SEARCH_PAGE_LIMIT posts rather than
            ' TWITTER_READ_LIMIT; the loop otherwise matches the other paged readers.
            getDic.Add("count", TWITTER_READ_SEARCH_PAGE_LIMIT)
            Do
                Console.WriteLine("しばらくお待ちください…" + vbNewLine)
                JsonString = auth.TweetGet("https://api.twitter.com/1.1/statuses/retweets_of_me.json", getDic)
                JsonJToken = JToken.Parse(JsonString)
                If JsonJToken.Count = 0 Then Exit Function
                ReDim screen_name(JsonJToken.Count - 1)
                ReDim id_str(JsonJToken.Count - 1)
                ReDim created_at(JsonJToken.Count - 1)
                ReDim text(JsonJToken.Count - 1)
                For i = 0 To JsonJToken.Count - 1
                    screen_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].user.screen_name"))
                    id_str(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].id_str"))
                    created_at(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].created_at"))
                    text(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].text"))
                Next
                If Not (ShowConsoleFromJson(screen_name, created_at, text, id_str)) Then
                    Exit Do
                Else
                    If getDic.ContainsKey("max_id") Then
                        getDic("max_id") = CStr(CLng(id_str(JsonJToken.Count - 1)) - 1)
                    Else
                        getDic.Add("max_id", CStr(CLng(id_str(JsonJToken.Count - 1)) - 1))
                    End If
                End If
            Loop
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' つぶやきを選択して削除する
    ''' </summary>
    ''' <param name="TweetCnt"></param>
    ''' <remarks></remarks>
    Private Function ReadDeleteTweet(ByVal TweetCnt As Integer) As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim screen_name() As String
        Dim id_str() As String
        Dim created_at() As String
        Dim text() As String
        Dim cKey As ConsoleKeyInfo
        Dim JsonString As String
        Dim JsonJToken As JToken
        Dim dtime As Date
        Dim i As Integer
        Try
            ' Only one page of up to TweetCnt posts is fetched, with no max_id paging, so posts
            ' older than that page cannot be reached from this picker.
            getDic.Add("count", TweetCnt)
            Console.WriteLine("しばらくお待ちください…" + vbNewLine)
            ' No screen_name is sent, so this is the own-timeline request the help text describes
            ' for /d.
            JsonString = auth.TweetGet("https://api.twitter.com/1.1/statuses/user_timeline.json", getDic)
            JsonJToken = JToken.Parse(JsonString)
            If JsonJToken.Count = 0 Then Exit Function
            ReDim screen_name(JsonJToken.Count - 1)
            ReDim id_str(JsonJToken.Count - 1)
            ReDim created_at(JsonJToken.Count - 1)
            ReDim text(JsonJToken.Count - 1)
            For i = 0 To JsonJToken.Count - 1
                screen_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].user.screen_name"))
                id_str(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].id_str"))
                created_at(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].created_at"))
                text(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].text"))
            Next
            Console.WriteLine("削除する自分のつぶやきを選択してください。")
            Console.WriteLine("↓キーで次のつぶやきを表示します。")
            Console.WriteLine("Dキーを押すとすぐ上に表示されている自分のつぶやきを削除することができます。")
            Console.WriteLine("Escのキーを押すとつぶやきの読み込みを中止します。" + vbNewLine)
            ' The first post is printed before any key is read. Afterwards i always names the post
            ' currently at the bottom of the screen, which is the one D offers to delete.
            i = 0
            dtime = TweetTimeParseExact(created_at(i))
            text(i) = ltgtDecode(text(i))
            Console.WriteLine(screen_name(i) + ":" + dtime.ToString("yyyy年M月d日(ddd)H時m分"))
            Console.WriteLine(text(i) + vbNewLine)
            Do While i < JsonJToken.Count
                cKey = Console.ReadKey(True)

                Select Case cKey.Key
                    Case ConsoleKey.DownArrow
                        ' Down on the last post ends the picker instead of fetching more posts.
                        If i = JsonJToken.Count - 1 Then Exit Do
                        i += 1
                        dtime = TweetTimeParseExact(created_at(i))
                        text(i) = ltgtDecode(text(i))
                        Console.WriteLine(screen_name(i) + ":" + dtime.ToString("yyyy年M月d日(ddd)H時m分"))
                        Console.WriteLine(text(i) + vbNewLine)
                    Case ConsoleKey.D
                        ' D asks for confirmation: Y deletes, any other key cancels, and in both
                        ' cases the picker closes.
                        Console.Write("本当に上のつぶやきを削除しますか? Y or N :")
                        cKey = Console.ReadKey(True)
                        If cKey.Key = ConsoleKey.Y Then
                            Console.WriteLine("")
                            DeleteTweet(id_str(i))
                            Exit Do
                        Else
                            Console.WriteLine("")
                        End If
                        Exit Do
                    Case ConsoleKey.Escape
                        Exit Do
                End Select
            Loop
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' 検索キーワードをもとにTweetを検索します
    ''' </summary>
    ''' <param name="KeyWord"></param>
    ''' <remarks></remarks>
    Private Function SearchTweet(ByVal KeyWord As String) As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim screen_name() As String
        Dim id_str() As String
        Dim created_at() As String
        Dim text() As String
        Dim cKey As ConsoleKeyInfo
        Dim JsonString As String
        Dim JsonJToken As JToken
        Dim dtime As Date
        Dim i As Integer
        Try
            ' The query is encoded once and reused for every page; only max_id changes between
            ' requests.
            getDic.Add("q", auth.UrlEncode(KeyWord))
            Do
                Console.WriteLine("しばらくお待ちください…" + vbNewLine)
                JsonString = auth.TweetGet("https://api.twitter.com/1.1/search/tweets.json", getDic)
                JsonJToken = JToken.Parse(JsonString)
                ' Search responses wrap the posts in a statuses array, so counts and token paths
                ' go through that member instead of the root as in the timeline readers.
                If JsonJToken.SelectToken("statuses").Count = 0 Then Exit Function
                ReDim screen_name(JsonJToken.SelectToken("statuses").Count - 1)
                ReDim id_str(JsonJToken.SelectToken("statuses").Count - 1)
                ReDim created_at(JsonJToken.SelectToken("statuses").Count - 1)
                ReDim text(JsonJToken.SelectToken("statuses").Count - 1)
                For i = 0 To JsonJToken.SelectToken("statuses").Count - 1
                    screen_name(i) = CStr(JsonJToken.SelectToken("statuses[" + CStr(i) + "].user.screen_name"))
                    id_str(i) = CStr(JsonJToken.SelectToken("statuses[" + CStr(i) + "].id_str"))
                    created_at(i) = CStr(JsonJToken.SelectToken("statuses[" + CStr(i) + "].created_at"))
                    text(i) = CStr(JsonJToken.SelectToken("statuses[" + CStr(i) + "].text"))
                Next
                Console.WriteLine("↓キーで次のつぶやきを表示します。")
                Console.WriteLine("LキーでつぶやきのURLにアクセスします。")
                Console.WriteLine("Escキーを押すとつぶやきの読み込みを中止します。" + vbNewLine)

                ' Unlike ShowConsoleFromJson, no reply or retweet key is offered here; only Down,
                ' L and Esc are handled, and any other key is ignored.
                i = 0
                dtime = TweetTimeParseExact(created_at(i))
                text(i) = ltgtDecode(text(i))
                Console.WriteLine(screen_name(i) + ":" + dtime.ToString("yyyy年M月d日(ddd)H時m分"))
                Console.WriteLine(text(i) + vbNewLine)
                ' Keys are read until the user steps past the last post on this page; the next
                ' page is fetched only then.
                While i < JsonJToken.SelectToken("statuses").Count
                    cKey = Console.ReadKey(True)
                    Select Case cKey.Key
                        Case ConsoleKey.DownArrow
                            If i = JsonJToken.SelectToken("statuses").Count - 1 Then Exit While
                            i += 1
                            dtime = TweetTimeParseExact(created_at(i))
                            text(i) = ltgtDecode(text(i))
                            Console.WriteLine(screen_name(i) + ":" + dtime.ToString("yyyy年M月d日(ddd)H時m分"))
                            Console.WriteLine(text(i) + vbNewLine)
                        Case ConsoleKey.L
                            AccessURL(text(i))
                        Case ConsoleKey.Escape
                            ' Esc leaves the outer Do directly, skipping the max_id update, and
                            ' the function returns True.
                            Exit Do
                    End Select
                End While
                ' Reached only after Down on the last post of a page. The next page starts one
                ' below that post's id, as in the timeline readers.
                If getDic.ContainsKey("max_id") Then
                    getDic("max_id") = CStr(CLng(id_str(JsonJToken.SelectToken("statuses").Count - 1)) - 1)
                Else
                    getDic.Add("max_id", CStr(CLng(id_str(JsonJToken.SelectToken("statuses").Count - 1)) - 1))
                End If
            Loop
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ホームTLのつぶやきを全件読み出す
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ReadALLHomeTLTweet(ByVal TweetCnt As Integer) As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim JsonString As String
        Dim text() As String
        Dim created_at() As String
        Dim screen_name() As String
        Dim JsonJToken As JToken
        Try
            ' TweetCnt was already limited by ExecuteCommand. A single request is made and ids are
            ' not collected, since this view neither pages nor replies.
            getDic.Add("count", TweetCnt)
            JsonString = auth.TweetGet("https://api.twitter.com/1.1/statuses/home_timeline.json", getDic)
            JsonJToken = JToken.Parse(JsonString)
            If JsonJToken.Count = 0 Then Exit Function
            ReDim screen_name(JsonJToken.Count - 1)
            ReDim created_at(JsonJToken.Count - 1)
            ReDim text(JsonJToken.Count - 1)
            For i = 0 To JsonJToken.Count - 1
                screen_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].user.screen_name"))
                created_at(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].created_at"))
                text(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].text"))
            Next
            ' Prints every post at once with no key handling, so reply, retweet and link opening
            ' are not available from this view.
            ShowConsoleAllFromJson(screen_name, created_at, text)
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 指定したユーザのつぶやきを全件読み出す
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ReadALLUserTweet(ByVal TweetCnt As Integer, ByVal UserName As String) As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim JsonString As String
        Dim text() As String
        Dim created_at() As String
        Dim screen_name() As String
        Dim JsonJToken As JToken
        Try
            ' Same single request as ReadALLHomeTLTweet, with screen_name added only when a name
            ' is given.
            getDic.Add("count", TweetCnt)
            If UserName <> "" Then
                getDic.Add("screen_name", auth.UrlEncode(UserName))
            End If
            JsonString = auth.TweetGet("https://api.twitter.com/1.1/statuses/user_timeline.json", getDic)
            JsonJToken = JToken.Parse(JsonString)
            If JsonJToken.Count = 0 Then Exit Function
            ReDim screen_name(JsonJToken.Count - 1)
            ReDim created_at(JsonJToken.Count - 1)
            ReDim text(JsonJToken.Count - 1)
            For i = 0 To JsonJToken.Count - 1
                screen_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].user.screen_name"))
                created_at(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].created_at"))
                text(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].text"))
            Next
            ShowConsoleAllFromJson(screen_name, created_at, text)
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 自分宛のつぶやきを読む
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ReadMentionsAllTweet() As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim JsonString As String
        Dim text() As String
        Dim created_at() As String
        Dim screen_name() As String
        Dim JsonJToken As JToken
        Try
            ' One request of up to TWITTER_READ_LIMIT mentions, printed all at once through
            ' ShowConsoleAllFromJson.
            getDic.Add("count", TWITTER_READ_LIMIT)
            JsonString = auth.TweetGet("https://api.twitter.com/1.1/statuses/mentions_timeline.json", getDic)
            JsonJToken = JToken.Parse(JsonString)
            If JsonJToken.Count = 0 Then Exit Function
            ReDim screen_name(JsonJToken.Count - 1)
            ReDim created_at(JsonJToken.Count - 1)
            ReDim text(JsonJToken.Count - 1)
            For i = 0 To JsonJToken.Count - 1
                screen_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].user.screen_name"))
                created_at(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].created_at"))
                text(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].text"))
            Next
            ShowConsoleAllFromJson(screen_name, created_at, text)
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 検索キーワードに合致するTweetを一気に読み出す
    ''' </summary>
    ''' <param name="KeyWord"></param>
    ''' <remarks></remarks>
    Private Function SearchALLTweet(ByVal KeyWord As String) As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim screen_name() As String
        Dim id_str() As String
        Dim created_at() As String
        Dim text() As String
        Dim JsonString As String
        Dim JsonJToken As JToken
        Dim dtime As Date
        Try
            getDic.Add("q", auth.UrlEncode(KeyWord))
            ' One request of up to TWITTER_READ_SEARCH_PAGE_LIMIT results; no max_id paging
            ' follows.
            getDic.Add("count", TWITTER_READ_SEARCH_PAGE_LIMIT)
            JsonString = auth.TweetGet("https://api.twitter.com/1.1/search/tweets.json", getDic)
            JsonJToken = JToken.Parse(JsonString)

            If JsonJToken.SelectToken("statuses").Count = 0 Then Exit Function
            ReDim screen_name(JsonJToken.SelectToken("statuses").Count - 1)
            ReDim id_str(JsonJToken.SelectToken("statuses").Count - 1)
            ReDim created_at(JsonJToken.SelectToken("statuses").Count - 1)
            ReDim text(JsonJToken.SelectToken("statuses").Count - 1)
            For i = 0 To JsonJToken.SelectToken("statuses").Count - 1
                screen_name(i) = CStr(JsonJToken.SelectToken("statuses[" + CStr(i) + "].user.screen_name"))
                id_str(i) = CStr(JsonJToken.SelectToken("statuses[" + CStr(i) + "].id_str"))
                created_at(i) = CStr(JsonJToken.SelectToken("statuses[" + CStr(i) + "].created_at"))
                text(i) = CStr(JsonJToken.SelectToken("statuses[" + CStr(i) + "].text"))
            Next

            ' Prints inline with the same decoding and time format as ShowConsoleAllFromJson
            ' rather than calling it.
            For i = 0 To JsonJToken.SelectToken("statuses").Count - 1
                dtime = TweetTimeParseExact(created_at(i))
                text(i) = ltgtDecode(text(i))
                Console.WriteLine(screen_name(i) + ":" + dtime.ToString("yyyy年M月d日(ddd)H時m分"))
                Console.WriteLine(text(i) + vbNewLine)
            Next
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 作成したリスト名一覧を読み出す
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ReadListName() As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim list_name() As String
        Dim member_count() As String
        Dim description() As String
        Dim JsonString As String
        Dim JsonJToken As JToken
        Try

            ' getDic stays empty, so the request carries no parameters; the response is read as a
            ' JSON array of list objects.
            JsonString = auth.TweetGet("http://api.twitter.com/1.1/lists/list.json", getDic)
            JsonJToken = JToken.Parse(JsonString)
            If JsonJToken.Count = 0 Then Exit Function
            ReDim list_name(JsonJToken.Count - 1)
            ReDim member_count(JsonJToken.Count - 1)
            ReDim description(JsonJToken.Count - 1)
            For i = 0 To JsonJToken.Count - 1
                list_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].name"))
                ' member_count is numeric in the JSON and is shown through its string conversion.
                member_count(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].member_count"))
                description(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].description"))
            Next
            For i = 0 To JsonJToken.Count - 1
                Console.WriteLine("リスト名:{0}", list_name(i))
                Console.WriteLine("説明:{0} 登録人数:{1}" + vbNewLine, description(i), member_count(i))
            Next
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' リストしているユーザのつぶやきを読み出す
    ''' </summary>
    ''' <param name="ListName"></param>
    ''' <remarks></remarks>
    Private Function ReadListTL(ByVal ListName As String) As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim screen_name() As String
        Dim id_str() As String
        Dim created_at() As String
        Dim text() As String
        Dim JsonString As String
        Dim JsonJToken As JToken
        Try
            ' One dictionary serves both requests, so slug is also sent with every lists/statuses
            ' call, together with list_id and, after the first page, max_id.
            getDic.Add("slug", auth.UrlEncode(ListName))
            JsonString = auth.TweetGet("http://api.twitter.com/1.1/lists/list.json", getDic)
            JsonJToken = JToken.Parse(JsonString)
            If JsonJToken.Count = 0 Then Exit Function

            For i = 0 To JsonJToken.Count - 1
                ' The match is on the list's name. If no list matches, list_id is never added. If
                ' two entries match, the first one is read.
                If ListName = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].name")) Then
                    getDic.Add("list_id", auth.UrlEncode(CStr(JsonJToken.SelectToken("[" + CStr(i) + "].id_str"))))
                    Exit For
                End If
            Next

            ' No count is sent here, so the page size is left to the server. The paging loop
            ' otherwise matches the home timeline reader.
            Do
                Console.WriteLine("しばらくお待ちください…" + vbNewLine)
                JsonString = auth.TweetGet("https://api.twitter.com/1.1/lists/statuses.json", getDic)
                JsonJToken = JToken.Parse(JsonString)
                If JsonJToken.Count = 0 Then Exit Function
                ReDim screen_name(JsonJToken.Count - 1)
                ReDim id_str(JsonJToken.Count - 1)
                ReDim created_at(JsonJToken.Count - 1)
                ReDim text(JsonJToken.Count - 1)
                For i = 0 To JsonJToken.Count - 1
                    screen_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].user.screen_name"))
                    id_str(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].id_str"))
                    created_at(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].created_at"))
                    text(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].text"))
                Next
                If Not (ShowConsoleFromJson(screen_name, created_at, text, id_str)) Then
                    Exit Do
                Else
                    If getDic.ContainsKey("max_id") Then
                        getDic("max_id") = CStr(CLng(id_str(JsonJToken.Count - 1)) - 1)
                    Else
                        getDic.Add("max_id", CStr(CLng(id_str(JsonJToken.Count - 1)) - 1))
                    End If
                End If
            Loop
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' リストしているユーザのつぶやきを200件一気に読み出す
    ''' </summary>
    ''' <param name="ListName"></param>
    ''' <remarks></remarks>
    Private Function ReadALLListTL(ByVal ListName As String) As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim JsonString As String
        Dim screen_name() As String
        Dim text() As String
        Dim created_at() As String
        Dim JsonJToken As JToken
        Dim JsonAllJToken As JToken
        Try
            ' count and slug go into the lists/list request as well as the statuses request,
            ' because the same dictionary is passed to both calls.
            getDic.Add("count", TWITTER_READ_LIMIT)
            getDic.Add("slug", auth.UrlEncode(ListName))
            JsonString = auth.TweetGet("http://api.twitter.com/1.1/lists/list.json", getDic)
            JsonJToken = JToken.Parse(JsonString)
            If JsonJToken.Count = 0 Then Exit Function
            For i = 0 To JsonJToken.Count - 1
                If ListName = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].name")) Then
                    getDic.Add("list_id", auth.UrlEncode(CStr(JsonJToken.SelectToken("[" + CStr(i) + "].id_str"))))
                    Exit For
                End If
            Next
            Console.WriteLine("しばらくお待ちください…" + vbNewLine)

            ' A second token variable keeps the statuses response apart from the list response
            ' parsed above; the list_id found by name is already in getDic.
            JsonString = auth.TweetGet("https://api.twitter.com/1.1/lists/statuses.json", getDic)
            JsonAllJToken = JToken.Parse(JsonString)
            If JsonAllJToken.Count = 0 Then Exit Function
            ReDim screen_name(JsonAllJToken.Count - 1)
            ReDim created_at(JsonAllJToken.Count - 1)
            ReDim text(JsonAllJToken.Count - 1)
            For i = 0 To JsonAllJToken.Count - 1
                screen_name(i) = CStr(JsonAllJToken.SelectToken("[" + CStr(i) + "].user.screen_name"))
                created_at(i) = CStr(JsonAllJToken.SelectToken("[" + CStr(i) + "].created_at"))
                text(i) = CStr(JsonAllJToken.SelectToken("[" + CStr(i) + "].text"))
            Next
            ShowConsoleAllFromJson(screen_name, created_at, text)
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ダイレクトメッセージを送る
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="DMMessage"></param>
    ''' <remarks></remarks>
    Private Sub SendDirectMessage(ByVal UserName As String, ByVal DMMessage As String)
        Dim postDic As New Dictionary(Of String, String)
        Dim dm As String
        ' Links are shortened before encoding so the shortener sees raw URLs. The length check in
        ' ExecuteCommand was made on the unshortened text.
        dm = ShortURL(DMMessage)
        dm = auth.UrlEncode(dm)
        Try
            ' The recipient is the first word after /dm and is encoded the same way as the message
            ' body.
            postDic.Add("screen_name", auth.UrlEncode(UserName))
            postDic.Add("text", dm)
            auth.TweetPost("https://api.twitter.com/1.1/direct_messages/new.json", postDic)
            Console.WriteLine("メッセージを送信しました!")
            Threading.Thread.Sleep(1000)
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
        End Try
    End Sub

    ''' <summary>
    ''' ダイレクトメッセージの送信分を出す
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ReadSentDirectMessage() As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim id_str() As String
        Dim text() As String
        Dim created_at() As String
        Dim recipient_name() As String
        Dim JsonString As String
        Dim JsonJToken As JToken
        Try
            getDic.Add("count", TWITTER_READ_LIMIT)
            Do
                Console.WriteLine("しばらくお待ちください…" + vbNewLine)
                JsonString = auth.TweetGet("https://api.twitter.com/1.1/direct_messages/sent.json", getDic)
                JsonJToken = JToken.Parse(JsonString)
                If JsonJToken.Count = 0 Then Exit Function
                ReDim recipient_name(JsonJToken.Count - 1)
                ReDim created_at(JsonJToken.Count - 1)
                ReDim id_str(JsonJToken.Count - 1)
                ReDim text(JsonJToken.Count - 1)
                For i = 0 To JsonJToken.Count - 1
                    ' Sent messages name the recipient, so recipient_screen_name fills the name
                    ' column that ShowConsoleFromJson prints and that its reply key addresses.
                    recipient_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].recipient_screen_name"))
                    created_at(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].created_at"))
                    id_str(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].id_str"))
                    text(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].text"))
                Next
                If Not (ShowConsoleFromJson(recipient_name, created_at, text, id_str)) Then
                    Exit Do
                Else
                    If getDic.ContainsKey("max_id") Then
                        getDic("max_id") = CStr(CLng(id_str(JsonJToken.Count - 1)) - 1)
                    Else
                        getDic.Add("max_id", CStr(CLng(id_str(JsonJToken.Count - 1)) - 1))
                    End If
                End If
            Loop
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ダイレクトメッセージの受信文を読み出す
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ReadDirectMessage() As Boolean
        Dim getDic As New Dictionary(Of String, String)
        Dim id_str() As String
        Dim text() As String
        Dim created_at() As String
        Dim sender_name() As String
        Dim JsonString As String
        Dim JsonJToken As JToken
        Try
            getDic.Add("count", TWITTER_READ_LIMIT)
            Do
                Console.WriteLine("しばらくお待ちください…" + vbNewLine)
                JsonString = auth.TweetGet("https://api.twitter.com/1.1/direct_messages.json", getDic)
                JsonJToken = JToken.Parse(JsonString)
                If JsonJToken.Count = 0 Then Exit Function
                ReDim sender_name(JsonJToken.Count - 1)
                ReDim created_at(JsonJToken.Count - 1)
                ReDim id_str(JsonJToken.Count - 1)
                ReDim text(JsonJToken.Count - 1)
                For i = 0 To JsonJToken.Count - 1
                    ' Received messages are listed under the sender's name; paging uses max_id one
                    ' below the last message id, as for posts.
                    sender_name(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].sender_screen_name"))
                    created_at(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].created_at"))
                    id_str(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].id_str"))
                    text(i) = CStr(JsonJToken.SelectToken("[" + CStr(i) + "].text"))
                Next
                If Not (ShowConsoleFromJson(sender_name, created_at, text, id_str)) Then
                    Exit Do
                Else
                    If getDic.ContainsKey("max_id") Then
                        getDic("max_id") = CStr(CLng(id_str(JsonJToken.Count - 1)) - 1)
                    Else
                        getDic.Add("max_id", CStr(CLng(id_str(JsonJToken.Count - 1)) - 1))
                    End If
                End If
            Loop
            Return True
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 取得した内容をコンソールに1件ずつ出力する
    ''' </summary>
    ''' <param name="screen_name"></param>
    ''' <param name="created_at"></param>
    ''' <param name="text"></param>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ShowConsoleFromJson(ByVal screen_name() As String, ByVal created_at() As String, ByVal text() As String, ByVal id() As String) As Boolean
        Dim dtime As Date
        Dim i As Integer
        Dim cKey As ConsoleKeyInfo
        Dim sr As New System.IO.StreamReader(Console.OpenStandardInput, System.Text.Encoding.GetEncoding("shift_jis"))
        Dim ReplyStr As String
        ' Returns True when Down is pressed on the last element, telling the caller to fetch the
        ' next page, and False on Esc, telling it to stop. The arrays must be parallel and
        ' non-empty, since element 0 is printed before any key is read.
        Console.WriteLine("↓キーで次のつぶやきを表示します。")
        Console.WriteLine("LキーでつぶやきのURLにアクセスします。")
        Console.WriteLine("0キーで返信を行います。")
        Console.WriteLine("1キーで公式リツイートを行います。")
        Console.WriteLine("Escキーを押すとつぶやきの読み込みを中止します。" + vbNewLine)
        i = 0
        dtime = TweetTimeParseExact(created_at(i))
        ' Arrays are reference types, so decoding writes back into the caller's array; each caller
        ' rebuilds its arrays with ReDim for every page.
        text(i) = ltgtDecode(text(i))
        Console.WriteLine(screen_name(i) + ":" + dtime.ToString("yyyy年M月d日(ddd)H時m分"))
        Console.WriteLine(text(i) + vbNewLine)
        Do While i < screen_name.Count
            cKey = Console.ReadKey(True)
            Select Case cKey.Key
                Case ConsoleKey.DownArrow
                    ' Down on the last element moves i to screen_name.Count, which ends the loop
                    ' without printing and returns True.
                    i += 1
                    If Not (i = screen_name.Count) Then
                        dtime = TweetTimeParseExact(created_at(i))
                        text(i) = ltgtDecode(text(i))
                        Console.WriteLine(screen_name(i) + ":" + dtime.ToString("yyyy年M月d日(ddd)H時m分"))
                        Console.WriteLine(text(i) + vbNewLine)
                    End If
                ' Keys 0, 1 and L act on post i, the one printed last.
                Case ConsoleKey.D0
                    Console.WriteLine("@" + screen_name(i) + "への返信を入力してください。")
                    Console.WriteLine("@ユーザ名の入力は不要です。先頭に@ユーザ名が自動的に追加されます。")
                    Console.Write("返信を入力:")
                    ' The reply is read through the shift_jis reader created above, the same
                    ' encoding Main uses for commands.
                    ReplyStr = sr.ReadLine
                    ReplyStr = ShortURL(ReplyStr)
                    ' The 140-character check counts the "@name " prefix as well as the typed text.
                    If (Trim(ReplyStr) <> "" And (("@" + screen_name(i) + " " + ReplyStr).Length <= MAX_TWEET_COUNT)) Then
                        ' The reply carries id(i) as in_reply_to_status_id. For example, replying
                        ' hello to user abc posts @abc hello, 10 characters, well under
                        ' MAX_TWEET_COUNT.
                        PostTweet("@" + screen_name(i) + " " + ReplyStr, "", id(i))
                    Else
                        Console.WriteLine("つぶやきに失敗しました！つぶやきを入力していないか、140文字以上になっていないか確認してください。")
                        Threading.Thread.Sleep(1000)
                    End If
                Case ConsoleKey.D1
                    ' The retweet uses id(i) and leaves the cursor on the same post, so further
                    ' keys still act on it.
                    ReTweet(id(i))
                Case ConsoleKey.L
                    AccessURL(text(i))
                Case ConsoleKey.Escape
                    Return False
            End Select
        Loop
        Return True
    End Function

    ''' <summary>
    ''' 取得した内容をコンソールに出力する
    ''' </summary>
    ''' <param name="screen_name"></param>
    ''' <param name="created_at"></param>
    ''' <param name="text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ShowConsoleAllFromJson(ByVal screen_name() As String, ByVal created_at() As String, ByVal text() As String) As Boolean
        Dim dtime As Date
        ' Prints every element in order without waiting for keys; empty arrays print nothing.
        For i = 0 To screen_name.Count - 1
            dtime = TweetTimeParseExact(created_at(i))
            text(i) = ltgtDecode(text(i))
            Console.WriteLine(screen_name(i) + ":" + dtime.ToString("yyyy年M月d日(ddd)H時m分"))
            Console.WriteLine(text(i) + vbNewLine)
        Next
    End Function

    ''' <summary>
    ''' Parses the created_at layout: day name, month name, day, 24-hour time, a numeric offset such
    ''' as +0000, then the year. InvariantInfo lets English names parse on any locale, and because
    ''' the string carries an offset, ParseExact returns the time converted to local time.
    ''' </summary>
    Private Function TweetTimeParseExact(ByVal TimeString As String) As DateTime
        Return (DateTime.ParseExact(TimeString, "ddd MMM d HH':'mm':'ss zzz yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None))
    End Function

    ''' <summary>
    ''' @をパラメータとして渡したTwitterのメッセージの中に含まれている
    ''' 通常の長いURLを短いURLに変換する
    ''' </summary>
    ''' <param name="mes">@をパラメータとして渡したTwitterのメッセージ</param>
    ''' <returns>URLを短縮した@をパラメータとして渡したTwitterのメッセージ</returns>
    ''' <remarks></remarks>
    Private Function ShortURL(ByVal mes As String) As String
        Dim ShortenDic As New Dictionary(Of String, String)
        Dim xdc As New XmlDocument
        Dim rep As String
        Dim re As Regex
        Dim m As MatchCollection
        Dim ShortUrlList As XmlNodeList
        Dim keyList As XmlNodeList
        Dim i As Integer
        Dim c As Integer

        ' The message is returned unchanged when it has no link or no short URLs come back.

        Try
            ' Matches http or https followed by a run of URL characters; a match stops at the
            ' first space or any character outside the class.
            re = New Regex("((http|https)://[\w\d/%#$&?()~_.=+-]+)")
            m = re.Matches(mes)
            If m.Count <> 0 Then

                ' Request parameters: a fixed version value, the login and API key from settings,
                ' and XML as the response format.
                ShortenDic.Add("version", "2.0.1")

                ShortenDic.Add("login", My.Settings.bitlyLogin)
                ShortenDic.Add("apiKey", My.Settings.bitlyAPIkey)
                ShortenDic.Add("format", "xml")
                ' All links go in one request: the first is the longUrl value and each further one
                ' is appended inside that same value. For two links a and b the value becomes
                ' a&longUrl=b.
                rep = m(0).Value
                For i = 1 To m.Count - 1
                    rep = rep + "&longUrl=" + m(i).Value
                Next
                ShortenDic.Add("longUrl", rep)

                ' Sent without OAuth, since the shortening service is authenticated by the login
                ' and key added above.
                rep = auth.HttpGetNoUseAuth("http://api.bit.ly/shorten", ShortenDic)
                xdc.LoadXml(rep)

                ' Each nodeKeyVal result pairs a nodeKey holding the long URL with its shortUrl,
                ' and the two node lists are read at the same index.
                ShortUrlList = xdc.SelectNodes("//results/nodeKeyVal/shortUrl")
                keyList = xdc.SelectNodes("//results/nodeKeyVal/nodeKey")

                If ShortUrlList.Count <> 0 Then
                    For c = 0 To ShortUrlList.Count - 1
                        ' String.Replace swaps every occurrence of each long URL for its short
                        ' form.
                        mes = mes.Replace(keyList(c).InnerText, ShortUrlList(c).InnerText)
                    Next
                    Return (mes)
                End If
            End If
        Catch ex As Exception
        End Try
        Return (mes)
    End Function

    ''' <summary>
    ''' つぶやきにURLが含まれている場合に
    ''' ブラウザを開いてURLを一括で開く
    ''' </summary>
    ''' <param name="tweet">つぶやきの内容</param>
    ''' <remarks></remarks>
    Private Sub AccessURL(ByVal tweet As String)
        Dim re As Regex
        Dim m As MatchCollection
        ' Uses the same pattern as ShortURL. Each matching URL is opened with the shell's default
        ' handler, one process per link, in the order they appear.
        re = New Regex("((http|https)://[\w\d/%#$&?()~_.=+-]+)")
        m = re.Matches(tweet)
        For i = 0 To m.Count - 1
            Process.Start(New ProcessStartInfo(m(i).Value) With {.UseShellExecute = True})
        Next
    End Sub

    ''' <summary>
    ''' Called on post text just before it is printed by each routine that displays posts.
    ''' </summary>
    Private Function ltgtDecode(ByVal EncodedMessage As String) As String
        ' Only "&lt;" and "&gt;" are turned back. "&amp;" and any other entity stay as received.
        Return EncodedMessage.Replace("&lt;", "<").Replace("&gt;", ">")
    End Function

    Private Sub PostList(ByVal UserName As String, ByVal ListName As String)
        Dim postDic As New Dictionary(Of String, String)
        Try
            ' ListName is sent as list_id and UserName as id, both unencoded, and the URL is built
            ' from the stored screen name rather than any name typed.
            postDic.Add("list_id", ListName)
            postDic.Add("id", UserName)
            auth.TweetPost(String.Format("http://api.twitter.com/1/{0}/team/members.xml", My.Settings.ScreenName), postDic)
            Console.WriteLine("リスト:{0}に登録しました!", ListName)
            Threading.Thread.Sleep(1000)
        Catch ex As WebException
            Console.WriteLine(ex.Message)
            Threading.Thread.Sleep(1000)
        End Try
    End Sub
End Module
