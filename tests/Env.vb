Imports System.Net.Sockets
Imports System.Text
Imports Npgsql

''' <summary>
''' The program's surroundings for a test run: a fresh database from src/DAT/LorraTix.sql, the INI
''' in DAT beside the test binaries (where InitGlobal looks), a spool folder, and the program
''' itself started as a process for the server tests. LORRATIX_TEST_DB and LORRATIX_TEST_PORT
''' choose the database and the server's port.
''' </summary>
Public Class Env
    Public Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
    Public Shared ReadOnly Spool As String = Path.Combine(Bin, "spool")
    Public Shared ReadOnly DbName As String = If(Environment.GetEnvironmentVariable("LORRATIX_TEST_DB"), "lorratix")
    Public Shared ReadOnly Port As Integer = CInt(If(Environment.GetEnvironmentVariable("LORRATIX_TEST_PORT"), "16001"))
    Private Shared mbReady As Boolean
    Private Shared moServer As Process

    Public Shared ReadOnly Property PgConnStr As String
        Get
            Return "Host=127.0.0.1;Username=postgres;Password=postgres;Database=" & DbName
        End Get
    End Property

    ''' <summary>Fresh schema, INI and spool folder, and the program's own set-up in this process.</summary>
    Public Shared Sub Ready()
        SyncLock GetType(Env)
            If mbReady Then Return
            Environment.SetEnvironmentVariable("LORRATIX_SPOOL", Spool)
            If Directory.Exists(Spool) Then Directory.Delete(Spool, True)
            Directory.CreateDirectory(Spool)
            Dim sRoot As String = Bin
            Do Until File.Exists(Path.Combine(sRoot, "src", "DAT", "LorraTix.sql"))
                sRoot = Path.GetDirectoryName(sRoot)
            Loop
            Sql("DROP SCHEMA public CASCADE; CREATE SCHEMA public;")
            Sql(File.ReadAllText(Path.Combine(sRoot, "src", "DAT", "LorraTix.sql")))
            Dim sIni As String = File.ReadAllText(Path.Combine(sRoot, "src", "DAT", "LorraTix.INI"))
            sIni = sIni.Replace("Location=lorratix", "Location=" & DbName).Replace("PortNo=6001", "PortNo=" & Port)
            Dim sDat As String = Path.Combine(Path.GetDirectoryName(Bin), "DAT")
            Directory.CreateDirectory(sDat)
            Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(Bin), "LOG"))
            File.WriteAllText(Path.Combine(sDat, "LorraTix.INI"), sIni)
            Sql("INSERT INTO xxparam (paramid, paramvalue) VALUES ('OPDATE', @p)", Format(Now, "yyyy/MM/dd"))
            Assert.True(LorraTix.Program.InitProgram(sDat))
            mbReady = True
        End SyncLock
    End Sub

    ''' <summary>The program started as it is from the README, once, listening on Port.</summary>
    Public Shared Sub StartServer()
        Ready()
        SyncLock GetType(Env)
            If moServer IsNot Nothing Then Return
            Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Bin, "LorraTix.exe") & """") With {.UseShellExecute = False}
            moServer = Process.Start(psi)
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not moServer.HasExited Then moServer.Kill()
            For i As Integer = 1 To 100
                Try
                    Using c As New TcpClient("127.0.0.1", Port)
                    End Using
                    Return
                Catch ex As SocketException
                    Threading.Thread.Sleep(200)
                End Try
            Next
            Throw New TimeoutException("LorraTix did not listen on " & Port)
        End SyncLock
    End Sub

    ''' <summary>One request, APID + command + version + body + byte 3; the reply without byte 3.</summary>
    Public Shared Function Send(ByVal psCmd As String, ByVal psBody As String, Optional ByVal psVer As String = "01") As String
        StartServer()
        Using c As New TcpClient("127.0.0.1", Port)
            Dim s As NetworkStream = c.GetStream()
            s.ReadTimeout = 20000
            Dim b() As Byte = Encoding.UTF8.GetBytes("TEST" & psCmd & psVer & psBody & ChrW(3))
            s.Write(b, 0, b.Length)
            Dim ms As New MemoryStream, buf(4095) As Byte, n As Integer
            Do
                n = s.Read(buf, 0, buf.Length)
                ms.Write(buf, 0, n)
            Loop Until n = 0 OrElse buf(n - 1) = 3
            Return Encoding.UTF8.GetString(ms.ToArray()).TrimEnd(ChrW(3))
        End Using
    End Function

    ''' <summary>Runs SQL with @p, @p1, @p2 … parameters; returns the first column of the first row.</summary>
    Public Shared Function Sql(ByVal psSql As String, ParamArray pvArgs() As Object) As Object
        Using cn As New NpgsqlConnection(PgConnStr)
            cn.Open()
            Using cmd As New NpgsqlCommand(psSql, cn)
                For i As Integer = 0 To pvArgs.Length - 1
                    cmd.Parameters.AddWithValue(If(i = 0, "p", "p" & i), pvArgs(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>The text of every document printed to a printer folder, oldest first.</summary>
    Public Shared Function Printed(ByVal psPrinter As String) As List(Of String)
        Dim sDir As String = Path.Combine(Spool, psPrinter)
        If Not Directory.Exists(sDir) Then Return New List(Of String)
        Return Directory.GetFiles(sDir).OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f, Encoding.UTF8)).ToList()
    End Function

    ''' <summary>A printer (a folder of the spool folder) with nothing printed on it yet.</summary>
    Public Shared Sub NewPrinter(ByVal psPrinter As String)
        Dim sDir As String = Path.Combine(Spool, psPrinter)
        If Directory.Exists(sDir) Then Directory.Delete(sDir, True)
        Directory.CreateDirectory(sDir)
    End Sub
End Class
