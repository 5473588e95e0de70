''' <summary>The program's start: the server answers handhelds, several at once.</summary>
<Collection("LorraTix")>
Public Class StartTests
    <Fact>
    Public Sub Started_server_answers_echo_to_two_clients_at_once()
        Env.StartServer()
        Dim t1 = Threading.Tasks.Task.Run(Function() Env.Send("ECHOSV", ""))
        Dim t2 = Threading.Tasks.Task.Run(Function() Env.Send("ECHOSV", ""))
        Assert.StartsWith("TESTECHOSV00000000", t1.Result)
        Assert.StartsWith("TESTECHOSV00000000", t2.Result)
    End Sub
End Class
