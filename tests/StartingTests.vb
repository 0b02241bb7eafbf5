''' <summary>
''' Starting the console: interactive and one-command modes, the PIN sign-in, /c, /u, ? and cls.
''' </summary>
Public Class StartingTests
    <Fact>
    Public Sub Interactive_GreetsThenRunsCommandsUntilExit()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            ' Starting with no arguments opens the interactive prompt.
            session.Start()
            session.WaitFor("コマンドを入力してください。")
            session.WaitFor("?を入力するとコマンドの説明が表示されます。")
            session.WaitFor("Twitter>")
            ' An unknown command prints an error and returns to the prompt instead of ending the
            ' session.
            session.Type("/nothing" + vbLf)
            session.WaitFor("コマンドラインオプションの指定方法が間違っています。")
            session.WaitFor("Twitter>")
            session.Type("exit" + vbLf)
            session.Finish()
        End Using
    End Sub

    <Fact>
    Public Sub OneCommand_RunsThatCommandAndEnds()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: older post", "carol: newer post"))
            ' In one-command mode the output has no prompt, and a count of 1 shows only carol's
            ' newer post.
            Dim output = session.Run("/ra", "1")
            Assert.Contains("carol:2026年12月14日(Mon)10時1分", output)
            Assert.DoesNotContain("older post", output)
            Assert.DoesNotContain("Twitter>", output)
        End Using
    End Sub

    <Fact>
    Public Sub FirstStart_SignsInWithPinAndSavesTheUser()
        ' signedIn:=False starts with no stored token, so the first command goes through the PIN
        ' sign-in.
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: hello"), signedIn:=False)
            session.Start("/u")
            ' The page printed as opened in the browser carries the PIN that the test types back.
            Dim page = session.WaitFor("</html>")
            Assert.Contains("[ブラウザ] " + session.Server.Url + "/oauth/authorize?oauth_token=", page)
            session.Type(RegularExpressions.Regex.Match(page, "暗証番号: (\d+)").Groups(1).Value + vbLf)
            Assert.Contains("現在のユーザ名:alice", session.Finish())
            Dim issued = session.Server.Data("access_tokens").Last()
            ' Single requires exactly one user.config anywhere under the work folder.
            Dim saved = File.ReadAllText(Directory.GetFiles(session.Work, "user.config", SearchOption.AllDirectories).Single())
            ' The saved settings must hold the issued token and secret, the user id 1 and the
            ' screen name.
            For Each value In {CStr(issued("token")), CStr(issued("secret")), "<value>1</value>", "<value>alice</value>"}
                Assert.Contains(value, saved)
            Next

            ' A second run reuses the saved sign-in, so no PIN prompt may appear.
            Dim again = session.Run("/ra")
            Assert.DoesNotContain("暗証番号", again)
            Assert.Contains("hello", again)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPin_IsRefusedAndNothingIsSaved()
        Using session As New ConsoleSession(ConsoleSession.NewData(), signedIn:=False)
            session.Start("/u")
            session.WaitFor("</html>")
            session.Type("0000000" + vbLf)
            Dim output = session.Finish()
            Assert.Contains("暗証番号が間違っています。正しく入力してください。", output)
            ' The user name is empty, followed directly by the carriage return.
            Assert.Contains("現在のユーザ名:" + vbCr, output)
            ' Only the seeded access token remains, so the wrong PIN caused no new token to be
            ' issued.
            Assert.Single(session.Server.Data("access_tokens"))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeUser_SignsInAgainAndSavesTheNewName()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            ' The server will sign the next authorization in as bob.
            session.Server.Data("authorize_account") = "bob"
            session.Start()
            session.WaitFor("Twitter>")
            session.Type("/c" + vbLf)
            Dim page = session.WaitFor("</html>")
            session.Type(RegularExpressions.Regex.Match(page, "暗証番号: (\d+)").Groups(1).Value + vbLf)
            session.WaitFor("Twitter>")
            session.Type("/u" + vbLf)
            session.WaitFor("現在のユーザ名:bob")
            session.Type("exit" + vbLf)
            session.Finish()
            ' A separate later run must still report bob, which shows the new name was saved.
            Assert.Contains("現在のユーザ名:bob", session.Run("/u"))
        End Using
    End Sub

    <Fact>
    Public Sub UserName_ShowsTheStoredScreenName()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            Assert.Contains("現在のユーザ名:alice", session.Run("/u"))
        End Using
    End Sub

    <Fact>
    Public Sub Help_ListsTheCommandsWithPli()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            Dim output = session.Run("?")
            Assert.Contains("※コマンドラインオプションの説明", output)
            Assert.Contains("/pli [ユーザ名] [リスト名] 指定したユーザを指定したリスト名に登録します。", output)
        End Using
    End Sub

    <Fact>
    Public Sub Cls_ClearsTheScreen()
        Using session As New ConsoleSession(ConsoleSession.NewData())
            ' ESC [2J is the ANSI escape sequence that clears the screen.
            Assert.Contains(ChrW(27) + "[2J", session.Run("cls"))
        End Using
    End Sub
End Class
