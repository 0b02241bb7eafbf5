''' <summary>
''' Runs the built console as a user does, in a pty (script), against a stand-in server hosted in
''' the test with the test's own data; keys are written as a terminal sends them.
''' </summary>
Public Class ConsoleSession
    Implements IDisposable

    Public Const DOWN As String = ChrW(27) + "[B"
    Public Const ESC As String = ChrW(27)
    Public ReadOnly Server As StandInServer
    Public ReadOnly Work As String = Directory.CreateTempSubdirectory("tweetconsole-test-").FullName
    Private ReadOnly StartInfo As ProcessStartInfo
    Private ReadOnly Output As New StringBuilder()
    Private Mark As Integer
    Private Console As Process
    Private Reader As Thread

    ''' <summary>
    ''' alice (signed in unless signedIn is False), bob and carol, and one status a line "user: text",
    ''' ids 1, 2, 3… in order.
    ''' </summary>
    Public Shared Function NewData(ParamArray statuses() As String) As JObject
        Dim data = JObject.Parse("{'consumer_key':'ck','consumer_secret':'cs','bitly_login':'bl','bitly_api_key':'bk','authorize_account':'alice',
            'users':[{'id_str':'1','screen_name':'alice'},{'id_str':'2','screen_name':'bob'},{'id_str':'3','screen_name':'carol'}],
            'statuses':[],'lists':[],'direct_messages':[],'access_tokens':[{'token':'at','secret':'as','screen_name':'alice'}]}")
        For i = 0 To statuses.Length - 1
            Dim parts = statuses(i).Split(": ", 2)
            CType(data("statuses"), JArray).Add(New JObject From {{"id_str", CStr(i + 1)}, {"text", parts(1)},
                {"created_at", "Mon Dec 14 10:" + (i Mod 60).ToString("00") + ":00 +0000 2026"}, {"user", New JObject From {{"screen_name", parts(0)}}}})
        Next
        Return data
    End Function

    Public Sub New(ByVal data As JObject, Optional ByVal signedIn As Boolean = True)
        Server = New StandInServer(data, FreePort())
        StartInfo = PrepareConsole(Server, Work, If(signedIn, data("access_tokens")(0), Nothing))
    End Sub

    ''' <summary>
    ''' Starts the console with these arguments (none: the interactive console).
    ''' </summary>
    Public Sub Start(ParamArray args() As String)
        Dim command = String.Join(" ", StartInfo.ArgumentList.Concat(args).Select(Function(a) "'" + a.Replace("'", "'\''") + "'"))
        Dim script As New ProcessStartInfo("script") With {.RedirectStandardInput = True, .RedirectStandardOutput = True}
        For Each arg In {"-qfec", "dotnet " + command, "/dev/null"}
            script.ArgumentList.Add(arg)
        Next
        For Each name In {"HOME", "PATH"}
            script.Environment(name) = StartInfo.Environment(name)
        Next
        script.Environment("LANG") = "C.UTF-8"
        script.Environment("TERM") = "xterm"
        script.Environment("TZ") = "UTC"
        Output.Clear()
        Mark = 0
        Console = Process.Start(script)
        Dim stdout = Console.StandardOutput
        Reader = New Thread(Sub()
                                Dim buffer(4095) As Char
                                Dim count As Integer = stdout.Read(buffer, 0, buffer.Length)
                                While count > 0
                                    SyncLock Output
                                        Output.Append(buffer, 0, count)
                                    End SyncLock
                                    count = stdout.Read(buffer, 0, buffer.Length)
                                End While
                            End Sub) With {.IsBackground = True}
        Reader.Start()
    End Sub

    ''' <summary>
    ''' Waits for text to appear after what the last wait found (anywhere, with fromStart), and
    ''' returns all output so far.
    ''' </summary>
    Public Function WaitFor(ByVal text As String, Optional ByVal fromStart As Boolean = False) As String
        Dim deadline = DateTime.Now.AddSeconds(20)
        Do
            SyncLock Output
                Dim found = Output.ToString().IndexOf(text, If(fromStart, 0, Mark), StringComparison.Ordinal)
                If found >= 0 Then
                    Mark = found + text.Length
                    Return Output.ToString()
                End If
                If DateTime.Now > deadline Then Throw New TimeoutException("Not seen: " + text + vbLf + "Output:" + vbLf + Output.ToString())
            End SyncLock
            Thread.Sleep(50)
        Loop
    End Function

    Public Sub Type(ByVal keys As String)
        Console.StandardInput.Write(keys)
        Console.StandardInput.Flush()
    End Sub

    ''' <summary>
    ''' Waits for the console to end and returns all it printed.
    ''' </summary>
    Public Function Finish() As String
        Assert.True(Console.WaitForExit(30000), "The console did not end:" + vbLf + Output.ToString())
        Reader.Join(5000)
        SyncLock Output
            Return Output.ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs one command in one-command mode and returns all it printed.
    ''' </summary>
    Public Function Run(ParamArray args() As String) As String
        Start(args)
        Return Finish()
    End Function

    ''' <summary>
    ''' Runs a one-by-one reader: waits for each post in turn, ↓ between them, then Esc; returns
    ''' all output.
    ''' </summary>
    Public Function ReadOneByOne(ByVal command As String, ParamArray shown() As String) As String
        Start(command.Split(" "c))
        WaitFor(shown(0))
        For Each post In shown.Skip(1)
            Type(DOWN)
            WaitFor(post)
        Next
        Type(ESC)
        Return Finish()
    End Function

    Public Function Statuses() As IEnumerable(Of JToken)
        Return Server.Data("statuses").ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Console IsNot Nothing AndAlso Not Console.HasExited Then Console.Kill(True)
        Server.Stop()
        Directory.Delete(Work, True)
    End Sub
End Class
