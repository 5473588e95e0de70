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

    <Fact>
    Public Sub Print_form_and_client_handler_construct()
        Env.Ready()
        Using f As New LorraTix.frmTM88
            Assert.NotNull(f.vsp)
        End Using
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Using h As New LorraTix.CClientHandle(l, 0, "X1", LorraTix.gCntStr, LorraTix.gCntStr, "Y")
        End Using
    End Sub
End Class
