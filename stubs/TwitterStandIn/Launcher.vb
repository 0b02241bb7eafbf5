''' <summary>
''' Starts the stand-in server and runs TweetConsole against it:
''' TwitterStandIn [--data ファイル] [--port 番号] [TweetConsoleの引数...]
''' The data file defaults to sample-data.json, the port to a free one. The console runs from a
''' copy of its build output whose config points at the server, with xdg-open's stand-in first on
''' PATH and a scratch HOME; the server stops when the console ends.
''' </summary>
Public Module Launcher
    Function Main(ByVal args() As String) As Integer
        Dim dataFile As String = Path.Combine(AppContext.BaseDirectory, "sample-data.json")
        Dim port As Integer = 0
        Dim i As Integer = 0
        Do While i + 1 < args.Length AndAlso (args(i) = "--data" Or args(i) = "--port")
            If args(i) = "--data" Then dataFile = args(i + 1) Else port = CInt(args(i + 1))
            i += 2
        Loop
        Dim server As New StandInServer(JObject.Parse(File.ReadAllText(dataFile)), If(port = 0, FreePort(), port))
        Dim work As String = Directory.CreateTempSubdirectory("tweetconsole-").FullName
        Console.WriteLine("試験用サーバ: {0} ({1})", server.Url, dataFile)
        Try
            Dim start = PrepareConsole(server, work, Nothing)
            For Each arg In args.Skip(i)
                start.ArgumentList.Add(arg)
            Next
            Using console = Process.Start(start)
                console.WaitForExit()
                Return console.ExitCode
            End Using
        Finally
            server.Stop()
            Directory.Delete(work, True)
        End Try
    End Function

    ''' <summary>
    ''' Copies the console built beside this program into work/console, its config set to the
    ''' server's address and keys (and to a token already issued, when access is given), and
    ''' returns how to start it: dotnet TweetConsole.dll, HOME at work/home, this folder on PATH.
    ''' </summary>
    Public Function PrepareConsole(ByVal server As StandInServer, ByVal work As String, ByVal access As JToken) As ProcessStartInfo
        Dim consoleDir As String = Path.Combine(work, "console")
        Dim home As String = Path.Combine(work, "home")
        Dim config As New XmlDocument() With {.PreserveWhitespace = True}
        Directory.CreateDirectory(consoleDir)
        Directory.CreateDirectory(Path.Combine(home, ".local", "share"))
        For Each file In Directory.GetFiles(AppContext.BaseDirectory, "*.dll").Concat(Directory.GetFiles(AppContext.BaseDirectory, "TweetConsole.*.json"))
            IO.File.Copy(file, Path.Combine(consoleDir, Path.GetFileName(file)))
        Next
        config.Load(Path.Combine(AppContext.BaseDirectory, "TweetConsole.dll.config"))
        Dim settings As New Dictionary(Of String, String) From {
            {"ServerUrl", server.Url}, {"ConsumerKey", CStr(server.Data("consumer_key"))}, {"ConsumerSecret", CStr(server.Data("consumer_secret"))},
            {"bitlyLogin", CStr(server.Data("bitly_login"))}, {"bitlyAPIkey", CStr(server.Data("bitly_api_key"))}}
        If access IsNot Nothing Then
            settings.Add("AccessToken", CStr(access("token")))
            settings.Add("AccessTokenSecret", CStr(access("secret")))
            settings.Add("ScreenName", CStr(access("screen_name")))
            settings.Add("UserId", CStr(server.Data("users").FirstOrDefault(Function(u) CStr(u("screen_name")) = CStr(access("screen_name")))("id_str")))
        End If
        For Each setting In settings
            config.SelectSingleNode("//setting[@name='" + setting.Key + "']/value").InnerText = setting.Value
        Next
        config.Save(Path.Combine(consoleDir, "TweetConsole.dll.config"))

        Dim start As New ProcessStartInfo("dotnet")
        start.ArgumentList.Add(Path.Combine(consoleDir, "TweetConsole.dll"))
        start.Environment("HOME") = home
        start.Environment("PATH") = AppContext.BaseDirectory.TrimEnd("/"c) + ":" + Environment.GetEnvironmentVariable("PATH")
        Return start
    End Function

    Public Function FreePort() As Integer
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function
End Module
