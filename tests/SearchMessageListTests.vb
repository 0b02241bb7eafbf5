''' <summary>
''' Search, direct messages and lists, the commands refused without their arguments, and a request
''' whose signature the service refuses.
''' </summary>
Public Class SearchMessageListTests
    ''' <summary>
    ''' Builds seed data with one direct message alice received and one she sent, plus three lists.
    ''' Only ids 21 and 23 belong to alice, and both are named friends.
    ''' </summary>
    Private Shared Function WithMessagesAndLists() As JObject
        Dim data = ConsoleSession.NewData("bob: b post", "alice: a post", "carol: c post")
        ' Json.NET accepts the single-quoted JSON used here.
        data("direct_messages") = JArray.Parse("[{'id_str':'11','text':'from bob','created_at':'Mon Dec 14 18:00:00 +0000 2026','sender_screen_name':'bob','recipient_screen_name':'alice'},
            {'id_str':'12','text':'to carol','created_at':'Mon Dec 14 18:05:00 +0000 2026','sender_screen_name':'alice','recipient_screen_name':'carol'}]")
        ' Two of my lists are named friends; the list readers read the first.
        data("lists") = JArray.Parse("[{'id_str':'21','owner':'alice','name':'friends','description':'close ones','members':['bob','carol']},
            {'id_str':'22','owner':'bob','name':'others','description':'not mine','members':['alice']},
            {'id_str':'23','owner':'alice','name':'friends','description':'same name','members':['alice']}]")
        Return data
    End Function

    <Fact>
    Public Sub Search_OneByOne_EveryWordMustMatch()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: red apple pie", "carol: green apple", "bob: red car", "carol: red apple juice"))
            ' Both words must appear in a post for it to match, so green apple and red car are
            ' left out.
            Dim output = session.ReadOneByOne("/s red apple", "red apple juice")
            Assert.DoesNotContain("green apple", output)
            Assert.DoesNotContain("red car", output)
            ' Past the only result the search ends; it does not fetch that result again.
            session.Start("/s", "juice")
            session.WaitFor("red apple juice")
            session.Type(ConsoleSession.DOWN)
            ' The result text appears exactly once, which shows that moving down past the only
            ' result did not show it again.
            Assert.Single(RegularExpressions.Regex.Matches(session.Finish(), "red apple juice"))
        End Using
    End Sub

    <Fact>
    Public Sub SearchAll_ShowsEveryMatch()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: red apple pie", "carol: green apple", "bob: red car", "carol: red apple juice"))
            Dim output = session.Run("/sa", "red", "apple")
            ' Matches are shown newest first.
            Assert.Matches("(?s)red apple juice.*red apple pie", output)
            Assert.DoesNotContain("green apple", output)
            Assert.DoesNotContain("red car", output)
        End Using
    End Sub

    <Fact>
    Public Sub CommandsWithoutTheirArguments_AreRefused()
        Using session As New ConsoleSession(WithMessagesAndLists())
            Assert.Contains("検索ワードを指定してください。", session.Run("/s"))
            Assert.Contains("検索ワードを指定してください。", session.Run("/sa"))
            Assert.Contains("リスト名を指定してください。", session.Run("/rli"))
            Assert.Contains("リスト名を指定してください。", session.Run("/rlia"))
            ' /pli is given a user name but no list name.
            Assert.Contains("引数の指定が間違っています。ヘルプで確認してください。", session.Run("/pli", "carol"))
            ' /dm is given a recipient but no message.
            Assert.Contains("引数の指定が間違っています。ヘルプで確認してください。", session.Run("/dm", "bob"))
            ' A 141-character message is one over the limit.
            Assert.Contains("メッセージの内容は140文字以内にしてください。", session.Run("/dm", "bob", New String("m"c, 141)))
            ' The refused commands changed nothing: there are still two messages, and list 21
            ' still has its two members.
            Assert.Equal(2, session.Server.Data("direct_messages").Count())
            Assert.Equal(2, session.Server.Data("lists")(0)("members").Count())
        End Using
    End Sub

    <Fact>
    Public Sub DirectMessage_IsSent()
        Using session As New ConsoleSession(WithMessagesAndLists())
            ' The words after the recipient are joined with single spaces into the message text.
            Assert.Contains("メッセージを送信しました!", session.Run("/dm", "bob", "see you", "tonight"))
            Dim sent = session.Server.Data("direct_messages").Last()
            Assert.Equal({"alice", "bob", "see you tonight"}, {CStr(sent("sender_screen_name")), CStr(sent("recipient_screen_name")), CStr(sent("text"))})
        End Using
    End Sub

    <Fact>
    Public Sub ReceivedMessages_ShowTheSender()
        Using session As New ConsoleSession(WithMessagesAndLists())
            ' The received-messages view shows the sender in the header and leaves out the message
            ' alice sent.
            Assert.DoesNotContain("to carol", session.ReadOneByOne("/rdm", "bob:2026年12月14日(Mon)18時0分" + vbCrLf + "from bob"))
        End Using
    End Sub

    <Fact>
    Public Sub SentMessages_ShowTheRecipient()
        Using session As New ConsoleSession(WithMessagesAndLists())
            ' The sent-messages view shows the recipient in the header instead.
            Assert.DoesNotContain("from bob", session.ReadOneByOne("/sdm", "carol:2026年12月14日(Mon)18時5分" + vbCrLf + "to carol"))
        End Using
    End Sub

    <Fact>
    Public Sub Lists_ShowMyListsWithDescriptionAndMembers()
        Using session As New ConsoleSession(WithMessagesAndLists())
            Dim output = session.Run("/li")
            ' Only alice's lists are shown, each with its name on one line and its description and
            ' member count on the next. List 22 belongs to bob and is left out.
            Assert.Contains("リスト名:friends" + vbCrLf + "説明:close ones 登録人数:2", output)
            Assert.DoesNotContain("others", output)
        End Using
    End Sub

    <Fact>
    Public Sub ListTimeline_OneByOne_MembersPostsOnly()
        Using session As New ConsoleSession(WithMessagesAndLists())
            ' List 21 has members bob and carol. alice's post must not appear, even though list
            ' 23, also named friends, has alice as a member.
            Assert.DoesNotContain("a post", session.ReadOneByOne("/rli friends", "c post", "b post"))
        End Using
    End Sub

    <Fact>
    Public Sub ListTimelineAll_MembersPostsAtOnce()
        Using session As New ConsoleSession(WithMessagesAndLists())
            Dim output = session.Run("/rlia", "friends")
            Assert.Matches("(?s)c post.*b post", output)
            Assert.DoesNotContain("a post", output)
        End Using
    End Sub

    <Fact>
    Public Sub PostList_AddsTheUserToMyList()
        Using session As New ConsoleSession(WithMessagesAndLists())
            ' Resetting the members to bob alone makes the new member's position visible.
            session.Server.Data("lists")(0)("members") = New JArray("bob")
            Assert.Contains("リスト:friendsに登録しました!", session.Run("/pli", "carol", "friends"))
            ' carol is appended after the existing member.
            Assert.Equal({"bob", "carol"}, session.Server.Data("lists")(0)("members").Select(Function(m) CStr(m)))
        End Using
    End Sub

    <Fact>
    Public Sub WrongSignature_IsRefusedWith401()
        Using session As New ConsoleSession(ConsoleSession.NewData("bob: secret post"))
            ' Changing the stored secret makes the server's signature check disagree with the
            ' client's. The server answers 401, and no post may be shown.
            session.Server.Data("access_tokens")(0)("secret") = "another secret"
            Dim output = session.Run("/ra")
            Assert.Contains("(401) Unauthorized", output)
            Assert.DoesNotContain("secret post", output)
        End Using
    End Sub
End Class
