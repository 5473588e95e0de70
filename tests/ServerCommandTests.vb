Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' PORDER, ORDERT, SELECT, SERVER, TCPCNT, CHKUSR, GETUSR and KPFIRE sent to the started program.
''' The rows are this class's own: item codes CMDI*, orders CMD*, users CMDU*, kitchen ports CMDK*.
''' </summary>
<Collection("LorraTix")>
Public Class ServerCommandTests
    ''' <summary>
    ''' Tab is the field separator of the server commands' bodies. Items and rows are split by ";".
    ''' </summary>
    Private Const T As String = vbTab

    Public Sub New()
        Env.Ready()
        ' Each test starts from the same rows: type 951, two items (CMDI2 at 30.5), CMDU1 with a
        ' stored password and CMDU2 with an empty one. orderi rows LIKE 'CMD%' include KPFIRE's
        ' CMDP1.
        Env.Sql("DELETE FROM menuitem WHERE itemcode LIKE 'CMDI%'; DELETE FROM menutype WHERE typeno = 951;" &
                "DELETE FROM po_h WHERE orderno LIKE 'CMD%'; DELETE FROM po_i WHERE orderno LIKE 'CMD%';" &
                "DELETE FROM orderi WHERE orderpid LIKE 'CMD%'; DELETE FROM id_user WHERE userid LIKE 'CMDU%';" &
                "INSERT INTO menutype (typeno, typename) VALUES (951, '麵類');" &
                "INSERT INTO menuitem (typeno, itemname, itemcode, kptype, price1, filedate) VALUES" &
                " (951, '牛肉麵', 'CMDI1', 'K1', 150, '2026-01-02 03:04:05'), (951, '紅茶', 'CMDI2', 'D1', 30.5, '2026-01-02 03:04:05');" &
                "INSERT INTO id_user (userid, username, userpwd, grpid) VALUES ('CMDU1', '測試員', '390033006E00', 'G1'), ('CMDU2', '別人', '', 'G1');")
    End Sub

    <Fact>
    Public Sub PORDER_adds_numbered_updates_and_cancels_pre_orders()
        Dim sHead As String = T & "MPO" & T & "王小明" & T & "0912" & T & "台北" & T & T & T & "2026/12/20" & T & "12:00" & T & "100" & T & "少冰"
        ' The kptypes are sent as "k1"/"d1" and stored upper-case. The second item's "2" is stored
        ' as pricetype, and the first, left empty, gets 1 (536).
        Dim sItems As String = ";951" & T & "牛肉麵" & T & T & "150" & T & "2" & T & "300" & T & T & T & "k1" & T & T & T & "小辣" & T & "CMDI1" &
                               ";951" & T & "紅茶" & T & T & "30" & T & "1" & T & "30" & T & "2" & T & T & "d1" & T & T & T & T & "CMDI2"
        ' With no order number, ADD answers a new one of "MP", today as yyyyMMdd, "-" and four
        ' digits.
        Dim r As String = Env.Send("PORDER", "ADD" & T & sHead & sItems)
        Assert.Matches("^TESTPORDER00000000MP" & Format(Now, "yyyyMMdd") & "-\d{4}$", r)
        ' 18 is "TEST" (4) + "PORDER" (6) + eight status digits.
        Dim sNo As String = r.Substring(18)
        ' amt 330 is the lines' 300 + 30, not the head's 100.
        Assert.Equal("王小明|330.00|2", Env.Sql("SELECT custname || '|' || amt || '|' || (SELECT count(*) FROM po_i WHERE orderno = @p) FROM po_h WHERE orderno = @p", sNo))
        Assert.Equal("1:K1:1:小辣,2:D1:2:", Env.Sql("SELECT string_agg(listno || ':' || kptype || ':' || pricetype || ':' || remark, ',' ORDER BY listno) FROM po_i WHERE orderno = @p", sNo))
        Dim r2 As String = Env.Send("PORDER", "ADD" & T & sHead & sItems)
        Assert.NotEqual(sNo, r2.Substring(18))
        Env.Sql("DELETE FROM po_h WHERE orderno = @p; DELETE FROM po_i WHERE orderno = @p", r2.Substring(18))
        ' A number given after ADD is kept as the order number.
        Assert.Equal("TESTPORDER00000000CMDPO1", Env.Send("PORDER", "ADD" & T & "CMDPO1" & sHead & sItems))

        ' UPD replaces the lines. Cutting at the last ";" drops Tea, so amt falls to 300 and one
        ' line remains.
        Assert.Equal("TESTPORDER00000000" & sNo, Env.Send("PORDER", "UPD" & T & sNo & sHead.Replace("王小明", "陳大文") & sItems.Substring(0, sItems.LastIndexOf(";"))))
        Assert.Equal("陳大文|300.00|1", Env.Sql("SELECT custname || '|' || amt || '|' || (SELECT count(*) FROM po_i WHERE orderno = @p) FROM po_h WHERE orderno = @p", sNo))

        ' DEL marks the head 已取消 and keeps the row. The phone comes after three empty fields.
        Assert.Equal("TESTPORDER00000000", Env.Send("PORDER", "DEL" & T & sNo & T & T & T & "0912"))
        Assert.Equal("已取消", Env.Sql("SELECT string_agg(status, ',') FROM po_h WHERE orderno = @p", sNo))
        Env.Sql("DELETE FROM po_h WHERE orderno = @p; DELETE FROM po_i WHERE orderno = @p", sNo)
    End Sub

    <Fact>
    Public Sub PORDER_UPD_that_fails_answers_99_and_keeps_the_order()
        ' An UPD with an empty order number fails with 99.
        Assert.StartsWith("TESTPORDER99000000", Env.Send("PORDER", "UPD" & T & T & "MPO" & T & "x" & T & "0912" & T & T & T & T & T & T & "0" & T))
        Assert.Equal("TESTPORDER00000000CMDPO2", Env.Send("PORDER", "ADD" & T & "CMDPO2" & T & "MPO" & T & "王小明" & T & "0912" & New String(T(0), 7) &
                                                         ";951" & T & "紅茶" & T & T & "30" & T & "1" & T & "30" & New String(T(0), 7) & "CMDI2"))
        ' a header cut short after the phone number
        Assert.StartsWith("TESTPORDER99000000", Env.Send("PORDER", "UPD" & T & "CMDPO2" & T & "MPO" & T & "x" & T & "0912"))
        ' The failed UPD left CMDPO2's name, amount and line as ADD stored them.
        Assert.Equal("王小明|30.00|1", Env.Sql("SELECT custname || '|' || amt || '|' || (SELECT count(*) FROM po_i WHERE orderno = 'CMDPO2') FROM po_h WHERE orderno = 'CMDPO2'"))
    End Sub

    <Fact>
    Public Sub ORDERT_stores_outside_orders_with_menu_lookups()
        ' The MT header is pipe-separated. Customer C001, ship term 自取 and S9 are what 565 reads
        ' back.
        Dim sMT As String = "MT|CMDT-MT1|2026/12/14|2026/12/15|18:00|C001|收件人|200|50|備註|外帶|A1|V01|地址|0912|12345678|CASH|自取|S9"
        ' A line is code|name|qty|price|amt|remark. The trailing ";3" equals the line count, as
        ' ";1" and ";0" do in the later calls.
        Dim sLines As String = ";CMDIX|不明|1|50|50|;CMDI1|牛肉麵A|1|150|150|小辣;CMDIY|不明|1|0|0|;3"
        Assert.Equal("TESTORDERT00000000CMDT-MT1", Env.Send("ORDERT", sMT & sLines))
        ' S9 is stored as both storeid and sourceid. upddate must be within 120 s of now.
        Assert.Equal("外帶|C001|自取|S9|S9|200.00|true", Env.Sql("SELECT ordertype || '|' || custname || '|' || shipterm || '|' || storeid || '|' || sourceid || '|' || amt || '|' || (abs(extract(epoch FROM localtimestamp - upddate)) < 120) FROM po_h WHERE orderno = 'CMDT-MT1'"))
        ' Unknown codes get type 99, type name "MT" and no kptype. CMDI1 takes 951/麵類/K1 from the
        ' menu but keeps the sent name 牛肉麵A.
        Assert.Equal("1:99:MT::不明,2:951:麵類:K1:牛肉麵A,3:99:MT::不明", Env.Sql("SELECT string_agg(listno || ':' || typeno || ':' || typename || ':' || kptype || ':' || itemname, ',' ORDER BY listno) FROM po_i WHERE orderno = 'CMDT-MT1'"))
        ' the same MT order again replaces it
        Assert.Equal("TESTORDERT00000000CMDT-MT1", Env.Send("ORDERT", sMT.Replace("C001", "C002") & ";CMDI2|紅茶|2|30|60|;1"))
        ' Sending the MT order again replaces its head and lines (one line now).
        Assert.Equal("C002|1", Env.Sql("SELECT custname || '|' || (SELECT count(*) FROM po_i WHERE orderno = 'CMDT-MT1') FROM po_h WHERE orderno = 'CMDT-MT1'"))

        Dim sUE As String = "UE|CMDT-UE1|2026/12/14|2026/12/14|19:00|收件人|120|0|備註|送貨地址"
        Assert.Equal("TESTORDERT00000000CMDT-UE1", Env.Send("ORDERT", sUE & ";CMDI2|紅茶|2|30|60|;1"))
        ' For UE the stored customer is "Uber Eats", with ship term 外送, storeid 01 and the menu's
        ' kptype D1.
        Assert.Equal("Uber Eats|外送|送貨地址|01|D1", Env.Sql("SELECT custname || '|' || shipterm || '|' || shipaddr || '|' || storeid || '|' || (SELECT kptype FROM po_i WHERE orderno = 'CMDT-UE1') FROM po_h WHERE orderno = 'CMDT-UE1'"))
        ' Unlike MT, the same UE order sent twice answers 99.
        Assert.StartsWith("TESTORDERT99000000", Env.Send("ORDERT", sUE & ";CMDI2|紅茶|2|30|60|;1"))
        ' DEL cancels the orders whose number starts so, on that ship date when one is given
        Assert.StartsWith("TESTORDERT00000000", Env.Send("ORDERT", "DEL|CMDT||2026/12/14;0"))
        ' MT1 ships 2026/12/15, so only UE1 is cancelled on 2026/12/14.
        Assert.Equal("CMDT-MT1:,CMDT-UE1:已取消", Env.Sql("SELECT string_agg(orderno || ':' || status, ',' ORDER BY orderno) FROM po_h WHERE orderno LIKE 'CMDT%'"))
        ' Without a ship date DEL cancels by the number alone.
        Assert.StartsWith("TESTORDERT00000000", Env.Send("ORDERT", "DEL|CMDT-MT1;0"))
        Assert.Equal("已取消", Env.Sql("SELECT status FROM po_h WHERE orderno = 'CMDT-MT1'"))
    End Sub

    <Theory>
    <InlineData("MT|CMDT-X|2026/12/14|2026/12/14|18:00|C|S|1|0")>
    <InlineData("UE|CMDT-X|2026/12/14")>
    <InlineData("DEL")>
    Public Sub ORDERT_header_with_too_few_fields_answers_90(sHead As String)
        ' Each header is short for its type, and 588 checks that no CMDT-X row was written.
        Assert.StartsWith("TESTORDERT90000000", Env.Send("ORDERT", sHead & ";CMDI1|牛肉麵|1|150|150|;1"))
        Assert.Equal(0L, Env.Sql("SELECT count(*) FROM po_h WHERE orderno = 'CMDT-X'"))
    End Sub

    <Fact>
    Public Sub SELECT_answers_names_types_rows_and_count()
        Const Q As String = "select itemcode, price1, filedate from menuitem where itemcode like 'CMDI%' order by itemcode"
        Const Rows As String = "CMDI1" & T & "150" & T & "2026/01/02 03:04:05;CMDI2" & T & "30.50" & T & "2026/01/02 03:04:05;RECORD_2"
        ' Flag "01" adds the "DBType_" type row. Numbers show two decimals, and timestamps show
        ' yyyy/MM/dd HH:mm:ss.
        Assert.Equal("TESTSELECT00000000itemcode" & T & "price1" & T & "filedate;DBType_C" & T & "N" & T & "D;" & Rows, Env.Send("SELECT", Q, "01"))
        ' "00" leaves the type row out. "10" at 598 quotes each value, and every answer ends with
        ' RECORD_ and the row count.
        Assert.Equal("TESTSELECT00000000itemcode" & T & "price1" & T & "filedate;" & Rows, Env.Send("SELECT", Q, "00"))
        Assert.Equal("TESTSELECT00000000itemcode" & T & "price1" & T & "filedate;DBType_C" & T & "N" & T & "D;" & Rows, Env.Send("SELECT", Q, "04"))
        Assert.EndsWith(";'CMDI2'" & T & "'30.50'" & T & "'2026/01/02 03:04:05';RECORD_2", Env.Send("SELECT", Q, "10"))
        ' No rows gives the bare prefix, and a failing query gives 99.
        Assert.Equal("TESTSELECT00000000", Env.Send("SELECT", "select itemcode from menuitem where itemcode = 'CMDI9'"))
        Assert.StartsWith("TESTSELECT99000000", Env.Send("SELECT", "select nosuchcolumn from menuitem"))
    End Sub

    <Fact>
    Public Sub SERVER_answers_rows_affected_or_99()
        Const U As String = "update menuitem set remark = 'S' where itemcode like 'CMDI%'"
        ' The status digits carry the affected row count, 2, with or without flag "04".
        Assert.Equal("TESTSERVER00000002", Env.Send("SERVER", U))
        Assert.Equal("TESTSERVER00000002", Env.Send("SERVER", U, "04"))
        Assert.Equal(2L, Env.Sql("SELECT count(*) FROM menuitem WHERE itemcode LIKE 'CMDI%' AND remark = 'S'"))
        Assert.StartsWith("TESTSERVER99", Env.Send("SERVER", "update nosuchtable set a = 1"))
    End Sub

    <Theory>
    <InlineData("TCPCNT", "1111", "TESTTCPCNT00000000")>
    <InlineData("TCPCNT", "1234", "TESTTCPCNT99000000")>
    <InlineData("CHKUSR", "CMDU1" & vbTab & "pw1", "TESTCHKUSR00000000")>
    <InlineData("CHKUSR", "CMDU1" & vbTab & "pw2", "TESTCHKUSR99000000")>
    <InlineData("CHKUSR", "CMDU2", "TESTCHKUSR00000000")>
    <InlineData("CHKUSR", "CMDU9" & vbTab & "pw1", "TESTCHKUSR99000000")>
    <InlineData("GETUSR", "CMDU9", "TESTGETUSR99000000")>
    Public Sub Wrong_passwords_and_unknown_users_answer_99(sCmd As String, sBody As String, sReply As String)
        Assert.StartsWith(sReply, Env.Send(sCmd, sBody))
    End Sub

    <Fact>
    Public Sub GETUSR_answers_the_users_row()
        Dim r As String = Env.Send("GETUSR", "CMDU1")
        ' The answer's header row starts with rno before the table's columns. The stored password
        ' is returned as stored.
        Assert.StartsWith("TESTGETUSR00000000rno" & T & "userid" & T & "username" & T & "userpwd" & T & "grpid", r)
        Assert.Contains(T & "CMDU1" & T & "測試員" & T & "390033006E00" & T & "G1" & T, r)
        Assert.EndsWith(";RECORD_1", r)
        ' A field after the user id does not change the answer.
        Assert.Contains(T & "CMDU2" & T & "別人" & T, Env.Send("GETUSR", "CMDU2" & T & "x"))
        Const N As String = "SELECT count(*) FROM pg_stat_activity WHERE datname = current_database()"
        Dim nOpen As Long = CLng(Env.Sql(N))
        For i As Integer = 1 To 30     ' the rights database's connection is closed after each answer
            Assert.StartsWith("TESTGETUSR00000000", Env.Send("GETUSR", "CMDU1"))
        Next
        ' 30 calls must not leave more database connections than before.
        Assert.True(CLng(Env.Sql(N)) <= nOpen)
    End Sub

    <Fact>
    Public Sub KPFIRE_prints_a_rush_slip_per_kitchen_port()
        ' All four row numbers are sent, the closed one included. 651 checks that it does not
        ' print.
        Dim r() As Integer = AddKitchenRows()
        Env.NewPrinter("CMDK1") : Env.NewPrinter("CMDK2")
        ' The body is the table, a tab and the row numbers joined by commas.
        Assert.Equal("TESTKPFIRE00000000", Env.Send("KPFIRE", "CMDP1" & T & String.Join(",", r)))
        Dim k1 As List(Of String) = Env.Printed("CMDK1"), k2 As List(Of String) = Env.Printed("CMDK2")
        ' The rows are on two ports, giving one rush slip on each printer.
        Assert.Single(k1) : Assert.Single(k2)
        Assert.Contains("<< 上菜 >>", k1(0))
        Assert.Contains(" 桌 號: CMDP1" & vbLf, k1(0))
        ' Each row prints as "  ** name X qty  remark" in the order the rows were added.
        Assert.Contains("  ** 牛肉麵 X 2  小辣" & vbLf & "  ** 紅茶 X 1  " & vbLf, k1(0))
        Assert.EndsWith("...<< CMDP1 >>..." & vbLf & "[CUT]" & vbLf, k1(0))
        Assert.Contains("  ** 滷肉飯 X 3  ", k2(0))
        Assert.DoesNotContain("已結", k2(0))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData(",,")>
    <InlineData("999999")>
    Public Sub KPFIRE_without_open_rows_answers_99(sRNo As String)
        ' An empty list, empty entries or an unknown row number all answer 99.
        Assert.StartsWith("TESTKPFIRE99000000", Env.Send("KPFIRE", "CMDP1" & T & sRNo))
    End Sub

    ''' <summary>With PrintKListENG=Y (read when a handler starts) the rush slip is the English one.</summary>
    <Fact>
    Public Sub KPFIRE_with_PrintKListENG_prints_the_English_slip()
        Dim r() As Integer = AddKitchenRows()
        Env.NewPrinter("CMDK1")
        ' The parameter is written before the handler thread starts, because the handler reads it
        ' when it starts.
        Env.Sql("INSERT INTO xxparam (paramid, paramvalue) VALUES ('PrintKListENG', 'y')")
        ' Port 0 lets the system pick a free port, which 674 reads back from LocalEndpoint.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim h As New LorraTix.CClientHandle(l, 0, "CMD", LorraTix.gCntStr, LorraTix.gCntStr, "Y")
        Try
            Dim th As New Threading.Thread(AddressOf h.RunHandle) With {.IsBackground = True}
            th.Start()
            Using c As New TcpClient("127.0.0.1", CType(l.LocalEndpoint, IPEndPoint).Port)
                ' A request is "TEST", the command, "01", then the body, ended by ChrW(3). The
                ' reply also ends with ChrW(3).
                Dim s As NetworkStream = c.GetStream(), b() As Byte = Encoding.UTF8.GetBytes("TESTKPFIRE01CMDP1" & T & r(0) & ChrW(3)), buf(255) As Byte
                s.Write(b, 0, b.Length)
                Assert.Equal("TESTKPFIRE00000000" & ChrW(3), Encoding.UTF8.GetString(buf, 0, s.Read(buf, 0, buf.Length)))
            End Using
        Finally
            ' The Finally removes the parameter and stops handler and listener even when an assert
            ' fails.
            Env.Sql("DELETE FROM xxparam WHERE paramid = 'PrintKListENG'")
            h.Dispose()
            l.Stop()
        End Try
        Dim d As String = Env.Printed("CMDK1").Single()
        ' The English slip heads with "Table:" and "Server:" lines in place of the Chinese ones.
        Assert.Contains("Table: CMDP1" & vbLf & "Server: MO" & vbLf, d)
        Assert.Contains("  ** 牛肉麵 X 2  小辣" & vbLf, d)
        Assert.EndsWith("[CUT]" & vbLf, d)
    End Sub

    ''' <summary>Order CMDP1's rows: two on port CMDK1, one on CMDK2 and one already closed on CMDK2.</summary>
    Private Shared Function AddKitchenRows() As Integer()
        Env.Sql("DELETE FROM orderi WHERE orderpid = 'CMDP1'")
        Dim r As New List(Of Integer)
        ' Each array is name, qty, remark, kport and opdate. NULLIF turns "" into a NULL date, so
        ' only 已結 has an opdate.
        For Each a In {({"牛肉麵", "2", "小辣", "CMDK1", ""}), ({"紅茶", "1", "", "CMDK1", ""}), ({"滷肉飯", "3", "", "CMDK2", ""}), ({"已結", "1", "", "CMDK2", "2026-01-01"})}
            ' RETURNING rno hands back each new row's number. qty is cast from text to numeric.
            r.Add(CInt(Env.Sql("INSERT INTO orderi (orderpid, itemname, qty, remark, kport, opdate) VALUES ('CMDP1', @p, @p1::numeric, @p2, @p3, NULLIF(@p4, '')::date) RETURNING rno", a(0), a(1), a(2), a(3), a(4))))
        Next
        Return r.ToArray()
    End Function
End Class
