''' <summary>
''' Posting: /t with bit.ly shortening and the 140-character rule, and /txt.
''' </summary>
Public Class PostingTests
    ''' <summary>
    ''' Registering the code-pages provider makes Encoding.GetEncoding("shift_jis") usable on .NET
    ''' Core, which TextFile_PostsEveryNonBlankLineThatFits_InOrder needs to write its input file.
    ''' Being a shared constructor, it runs once before any test in the class.
    ''' </summary>
    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Returns the text of every status on the fake server whose author's screen_name is alice, in
    ''' server order. Tests can then compare exactly what the command posted while ignoring posts
    ''' seeded for other users.
    ''' </summary>
    Private Shared Function Posted(ByVal session As ConsoleSession) As String()
        Return session.Statuses().Where(Function(s) CStr(s("user")("screen_name")) = "alice").Select(Function(s) CStr(s("text"))).ToArray()
    End Function

    <Fact>
    Public Sub Tweet_PromptedText_IsPostedWithItsLinksShortened()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            session.Start("/t")
            session.WaitFor("つぶやきを入力:")
            ' The expected text on the Assert below assumes each long link is replaced in the
            ' order it appears, so the first link becomes /s/0 and the second becomes /s/1.
            session.Type("two links http://example.com/a/very/long/path/to/one/page.html and https://example.org/another/long/path" + vbLf)
            Assert.Contains("つぶやきました!", session.Finish())
            Assert.Equal({"two links " + session.Server.Url + "/s/0 and " + session.Server.Url + "/s/1"}, Posted(session))
        End Using
    End Sub

    <Fact>
    Public Sub Tweet_LengthIsCheckedAfterShortening_AndBlankPromptIsRefused()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            ' The link is 19 + 60 = 79 characters, so the post is 100 + 1 + 79 = 180 characters
            ' before shortening. It is accepted only because the length is checked after the link
            ' becomes the much shorter server URL plus /s/0.
            Dim longLink = "http://example.com/" + New String("p"c, 60)
            Assert.Contains("つぶやきました!", session.Run("/t", New String("x"c, 100), longLink))
            ' A 141-character post with no link cannot shrink, so it stays one character over the
            ' limit and is refused.
            Assert.Contains("つぶやきに失敗しました！", session.Run("/t", New String("y"c, 141)))
            session.Start("/t")
            session.WaitFor("つぶやきを入力:")
            ' Whitespace-only input at the prompt is refused in the same way as an over-long post.
            session.Type("   " + vbLf)
            Assert.Contains("つぶやきに失敗しました！", session.Finish())
            Assert.Equal({New String("x"c, 100) + " " + session.Server.Url + "/s/0"}, Posted(session))
        End Using
    End Sub

    <Fact>
    Public Sub Tweet_ShortenRefused_PostsTheTextAsItIs()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            ' Changing the key the server expects makes the shortening request fail. The post must
            ' still go out, with the link left as typed.
            session.Server.Data("bitly_api_key") = "another key"
            session.Run("/t", "see", "http://example.com/long/link")
            Assert.Equal({"see http://example.com/long/link"}, Posted(session))
        End Using
    End Sub

    <Fact>
    Public Sub TextFile_PostsEveryNonBlankLineThatFits_InOrder()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            Dim file = Path.Combine(session.Work, "lines.txt")
            IO.File.WriteAllLines(file, {"最初の行", "", New String("z"c, 141), "fourth line"}, Encoding.GetEncoding("shift_jis"))
            Dim output = session.Run("/txt", file)
            Assert.Matches("(?s):1行目.*:4行目", output)
            Assert.DoesNotContain(":3行目", output)
            Assert.Equal({"最初の行", "fourth line"}, Posted(session))
        End Using
    End Sub

    <Fact>
    Public Sub TextFile_LineN_PostsThatLine()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            Dim file = Path.Combine(session.Work, "lines.txt")
            IO.File.WriteAllLines(file, {"one", "two", "three"})
            Assert.Contains("つぶやきました!:2行目", session.Run("/txt", "2", file))
            Assert.Equal({"two"}, Posted(session))
        End Using
    End Sub

    <Fact>
    Public Sub TextFile_Random_PostsOneLineAndNamesIt()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            Dim file = Path.Combine(session.Work, "lines.txt")
            Dim lines = {"alpha", "beta", "gamma"}
            IO.File.WriteAllLines(file, lines)
            ' Captures the single digit of the reported line number, which is enough for a
            ' three-line file, and maps it back through the 1-based index to the line that must
            ' have been posted.
            Dim row = RegularExpressions.Regex.Match(session.Run("/txt", "/rnd", file), ":(\d)行目").Groups(1).Value
            Assert.Equal({lines(CInt(row) - 1)}, Posted(session))
        End Using
    End Sub

    <Fact>
    Public Sub TextFile_LinePastTheEnd_MissingFile_AndBadOption_PostNothing()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            Dim file = Path.Combine(session.Work, "lines.txt")
            IO.File.WriteAllLines(file, {"one", "two"})
            Assert.Contains("行数の指定がテキストファイルの行数を超えています。", session.Run("/txt", "3", file))
            Assert.Contains("テキストファイルが見つかりません。", session.Run("/txt", "1", file + ".missing"))
            ' Giving no file argument at all produces the same not-found message as a missing
            ' path.
            Assert.Contains("テキストファイルが見つかりません。", session.Run("/txt"))
            IO.File.WriteAllText(file, "")
            ' An empty file leaves /rnd no line to pick, and this is reported as an out-of-range
            ' line number.
            Assert.Contains("行数の指定がテキストファイルの行数を超えています。", session.Run("/txt", "/rnd", file))
            Assert.Contains("引数の指定が間違っています。", session.Run("/txt", "x", file))
            ' None of the refused calls above may have posted anything.
            Assert.Empty(Posted(session))
        End Using
    End Sub
End Class
