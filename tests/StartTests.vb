''' <summary>The program's start: the server answers handhelds, several at once.</summary>
<Collection("LorraTix")>
Public Class StartTests
    <Fact>
    Public Sub Started_server_answers_echo_to_two_clients_at_once()
        Env.StartServer()
        ' Two clients connect at once. Both must be answered, so the server cannot be serving only
        ' one connection at a time.
        Dim t1 = Threading.Tasks.Task.Run(Function() Env.Send("ECHOSV", ""))
        Dim t2 = Threading.Tasks.Task.Run(Function() Env.Send("ECHOSV", ""))
        Assert.StartsWith("TESTECHOSV00000000", t1.Result)
        Assert.StartsWith("TESTECHOSV00000000", t2.Result)
    End Sub

    <Fact>
    Public Sub Two_requests_in_one_write_get_two_answers()
        Env.StartServer()
        Using c As New Net.Sockets.TcpClient("127.0.0.1", Env.Port)
            Dim s As Net.Sockets.NetworkStream = c.GetStream(), buf(4095) As Byte, n As Integer, got As String = ""
            s.ReadTimeout = 20000
            ' Two framed requests arrive in a single write, so the server has to split them at
            ' each ChrW(3).
            Dim b() As Byte = Text.Encoding.UTF8.GetBytes("TESTECHOSV01" & ChrW(3) & "TESTECHOSV01" & ChrW(3))
            s.Write(b, 0, b.Length)
            Do
                n = s.Read(buf, 0, buf.Length)
                got &= Text.Encoding.UTF8.GetString(buf, 0, n)
            Loop Until n = 0 OrElse got.Split(ChrW(3)).Length > 2
            Assert.Matches("^(TESTECHOSV00000000\d+\x03){2}$", got)
        End Using
    End Sub

End Class
