''' <summary>
''' The timeline readers, one by one and at once, and the keys of the one-by-one reader.
''' </summary>
Public Class ReadingTests
    <Fact>
    Public Sub Home_OneByOne_NewestFirstUntilEsc()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: first post", "carol: second post", "bob: third post"))
            ' The expected screens are listed newest first. The first one includes the header line
            ' with the author and posting time, followed by CRLF and the text.
            Dim output = session.ReadOneByOne("/r", "bob:2026年12月14日(Mon)10時2分" + vbCrLf + "third post", "second post")
            ' Reading stops before the oldest post is reached, so that post must never appear.
            Assert.DoesNotContain("first post", output)
        End Using
    End Sub

    <Fact>
    Public Sub Home_PastTheLastPost_FetchesTheNextPageWithMaxId()
        ' The # on both sides of each number keeps a wait for post #1# from matching inside #10#
        ' or #201#. With 201 posts, 200 DOWN presses from the newest post land exactly on #1.
        Dim statuses = Enumerable.Range(1, 201).Select(Function(i) "bob: post #" & i & "#").ToArray()
        Using session As New ConsoleSession(ConsoleSession.NewData(statuses))
            session.Start("/r")
            session.WaitFor("post #201#")
            ' All 200 DOWN keys are typed in one go instead of one wait per post.
            session.Type(String.Concat(Enumerable.Repeat(ConsoleSession.DOWN, 200)))
            session.WaitFor("post #1#")
            session.Type(ConsoleSession.ESC)
            session.Finish()
        End Using
    End Sub

    <Fact>
    Public Sub HomeAll_ShowsTheNewestN()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: first post", "carol: second post", "bob: third post"))
            Dim output = session.Run("/ra", "2")
            Assert.Contains("third post", output)
            Assert.Contains("second post", output)
            Assert.DoesNotContain("first post", output)
        End Using
    End Sub

    <Fact>
    Public Sub HomeAll_DefaultsTo20_Over200Gives20_AndRefusesANonNumber()
        Dim statuses = Enumerable.Range(1, 25).Select(Function(i) "bob: post #" & i & "#").ToArray()
        Using session As New ConsoleSession(ConsoleSession.NewData(statuses))
            ' Both giving no count and giving a count of 500 must show 20 posts.
            For Each args In {({"/ra"}), ({"/ra", "500"})}
                Dim output = session.Run(args)
                Assert.Equal(20, RegularExpressions.Regex.Matches(output, "bob:2026").Count)
                ' With 25 posts, the newest 20 are #25 down to #6, so #6 is the oldest post that
                ' must be shown.
                Assert.Contains("post #6#", output)
            Next
            ' A count that is not a number is refused.
            Assert.Contains("コマンドラインオプションの指定方法が間違っています。", session.Run("/ra", "x"))
        End Using
    End Sub

    <Fact>
    Public Sub User_OneByOne_ThatUsersPostsOrMine()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: b one", "carol: c one", "bob: b two", "alice: a one"))
            Assert.DoesNotContain("c one", session.ReadOneByOne("/ru bob", "b two", "b one"))
            ' With no user name, /ru reads the signed-in account's own posts, here alice's.
            Assert.Contains("alice:", session.ReadOneByOne("/ru", "a one"))
        End Using
    End Sub

    <Fact>
    Public Sub UserAll_ShowsThatUsersPosts()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: b one", "carol: c one", "bob: b two"))
            Dim output = session.Run("/rua", "bob")
            ' The user's posts are shown newest first.
            Assert.Matches("(?s)b two.*b one", output)
            Assert.DoesNotContain("c one", output)
        End Using
    End Sub

    <Fact>
    Public Sub Mentions_OneByOne()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: hi @alice", "carol: no mention"))
            Assert.DoesNotContain("no mention", session.ReadOneByOne("/rm", "hi @alice"))
        End Using
    End Sub

    <Fact>
    Public Sub MentionsAll_AtOnce()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: hi @alice", "carol: no mention", "carol: hey @alice"))
            Dim output = session.Run("/rma")
            ' Only the posts that mention the user are shown, newest first.
            Assert.Matches("(?s)hey @alice.*hi @alice", output)
            Assert.DoesNotContain("no mention", output)
        End Using
    End Sub

    <Fact>
    Public Sub RetweetsOfMe_ShowsMyRetweetedPosts()
        Dim data = ConsoleSession.NewData("alice: worth sharing", "alice: plain one", "bob: RT @alice: worth sharing")
        data("statuses")(2)("retweeted_status_id_str") = "1"
        Using session As New ConsoleSession(data)
            ' The screen shows alice's original post, not bob's retweet of it.
            Dim output = session.ReadOneByOne("/rto", "alice:2026年12月14日(Mon)10時0分" + vbCrLf + "worth sharing")
            Assert.DoesNotContain("plain one", output)
        End Using
    End Sub

    <Fact>
    Public Sub Reply_PostsToThePostOnScreen()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: a question"))
            session.Start("/r")
            session.WaitFor("a question")
            ' The 0 key opens a reply to the post on screen. The reply must be prefixed with @bob
            ' and point at id 1, the only seeded post.
            session.Type("0")
            session.WaitFor("返信を入力:")
            session.Type("an answer" + vbLf)
            session.WaitFor("つぶやきました!")
            session.Type(ConsoleSession.ESC)
            session.Finish()
            Dim reply = session.Statuses().Last()
            Assert.Equal("@bob an answer", CStr(reply("text")))
            Assert.Equal("1", CStr(reply("in_reply_to_status_id_str")))
        End Using
    End Sub

    <Fact>
    Public Sub Retweet_RetweetsThePostOnScreen()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: share me"))
            session.Start("/r")
            session.WaitFor("share me")
            ' The 1 key retweets the post on screen, and the new status must point at id 1.
            session.Type("1")
            session.WaitFor("リツイートしました!")
            session.Type(ConsoleSession.ESC)
            session.Finish()
            Dim retweet = session.Statuses().Last()
            Assert.Equal("RT @bob: share me", CStr(retweet("text")))
            Assert.Equal("1", CStr(retweet("retweeted_status_id_str")))
        End Using
    End Sub

    <Fact>
    Public Sub OpenLinks_OpensEveryLinkOfThePostInTheBrowser()
        Using session As New ConsoleSession(ConsoleSession.NewData("carol: see http://example.com/a and http://example.com/b"))
            session.Start("/r")
            session.WaitFor("example.com/b")
            ' The L key opens every link in the post on screen.
            session.Type("L")
            ' Each link opens in its own browser process, so they may print in either order.
            session.WaitFor("[ブラウザ] http://example.com/a", fromStart:=True)
            session.WaitFor("[ブラウザ] http://example.com/b", fromStart:=True)
            session.Type(ConsoleSession.ESC)
            session.Finish()
        End Using
    End Sub

    <Fact>
    Public Sub Delete_DThenY_DeletesThePostOnScreen()
        Using session As New ConsoleSession(ConsoleSession.NewData("alice: oldest", "alice: remove me", "bob: other", "alice: keep new"))
            ' Each array lists the ids left after that pass. /d shows only alice's posts, newest
            ' first. In the first pass, DOWN moves from id 4 to id 2. In the second pass, id 2 is
            ' gone, so DOWN reaches id 1.
            For Each remaining In {({"1", "3", "4"}), ({"3", "4"})}
                session.Start("/d")
                session.WaitFor("keep new")
                session.Type(ConsoleSession.DOWN)
                ' The second time the post on screen is the last one.
                session.WaitFor(If(remaining.Length = 3, "remove me", "oldest"))
                session.Type("d")
                session.WaitFor("Y or N :")
                session.Type("y")
                Assert.Contains("つぶやきを削除しました！", session.Finish())
                Assert.Equal(remaining, session.Statuses().Select(Function(s) CStr(s("id_str"))))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Delete_DThenN_DeletesNothing()
        Using session As New ConsoleSession(ConsoleSession.NewData("alice: keep old", "alice: keep new"))
            session.Start("/d")
            session.WaitFor("keep new")
            session.Type("d")
            session.WaitFor("Y or N :")
            ' Answering n cancels the deletion, so both posts must remain.
            session.Type("n")
            Assert.DoesNotContain("つぶやきを削除しました", session.Finish())
            Assert.Equal(2, session.Statuses().Count())
        End Using
    End Sub
End Class
