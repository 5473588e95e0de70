Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text

''' <summary>The handhelds' table and order commands (CClientHandle) against PostgreSQL.</summary>
<Collection("LorraTix")>
Public Class ServerOrderTests
    ''' <summary>
    ''' Collects every NotifyEvent message from handlers built by SendWith. The handler raises them
    ''' on its own background thread, hence a concurrent queue. Assert.Contains checks against its
    ''' contents.
    ''' </summary>
    Private ReadOnly mEvents As New Concurrent.ConcurrentQueue(Of String)

    ''' <summary>
    ''' Prepares the environment before each query. Concatenating with "" turns a Nothing result
    ''' into an empty string, so an assertion compares text and never hits a null.
    ''' </summary>
    Private Shared Function Sql(ByVal psSql As String, ParamArray pvArgs() As Object) As String
        Env.Ready()
        Return Env.Sql(psSql, pvArgs) & ""
    End Function

    ''' <summary>
    ''' Leaving psStatus out creates a table row with an empty status. The refusal theory passes
    ''' Nothing to skip the row entirely and "C" to try another status.
    ''' </summary>
    Private Shared Sub Table(ByVal psName As String, ByVal piArea As Integer, ByVal psNo As String, Optional ByVal psStatus As String = "")
        Sql("INSERT INTO tblinfo (tblname, areano, tblno, status) VALUES (@p, @p1, @p2, @p3)", psName, piArea, psNo, psStatus)
    End Sub

    ' ORDERB's header (2 table, 3 guests, 4 amount, 5 user, 6 POS id) and item records (1 typeno, 2 name,
    ' 3 type, 4 price, 5 qty, 6 amt, 7 price type, 8 cap, 11 delete mark, 12 remark, 13 code, 14 KPType).
    Private Shared Function Order(ByVal psTbl As String, ByVal pdAmt As Decimal, ParamArray psItems() As String) As String
        ' The header's fields are tab-joined, then items follow after ";". For example,
        ' Order("OB1", 300, i1, i2) gives "H", "x", "OB1", "2", "300", "U1", "POS01;i1;i2". Tests
        ' add a header remark by replacing "POS01;" with "POS01", a tab, the remark and ";".
        Return "H" & vbTab & "x" & vbTab & psTbl & vbTab & "2" & vbTab & pdAmt & vbTab & "U1" & vbTab & "POS01;" & String.Join(";", psItems)
    End Function

    Private Shared Function Itm(ByVal piType As Integer, ByVal psName As String, ByVal psType As String, ByVal pdPrice As Decimal, ByVal piQty As Integer, ByVal psRemark As String, ByVal psKP As String) As String
        ' The amount field is computed here, so Itm(2, "紅茶", "A1", 30, 2, …) sends 60. The item
        ' code is "C" plus the type number. The four empty fields are cap through delete mark.
        Return String.Join(vbTab, "I", piType, psName, psType, pdPrice, piQty, pdPrice * piQty, "1", "", "", "", "", psRemark, "C" & piType, psKP)
    End Function

    Private Shared Function Rows(ByVal psTbl As String) As String
        ' Each line's columns are space-joined, and lines are ';'-joined in insertion (rno) order.
        ' concat_ws skips only NULLs, so an empty column shows as a doubled space, as in "不辣  U1"
        ' where servtype is empty.
        Return Sql("SELECT string_agg(concat_ws(' ', listno, itemname, itemtype, qty, price, amt, kport, remark, servtype, orderuserid), ';' ORDER BY rno) FROM orderi WHERE tblname = @p AND listno > 0 AND itemname <> '開桌'", psTbl)
    End Function

    ' The open-table line and earlier orders moved back, out of the one-second repeat check.
    Private Shared Sub Age(ByVal psTbl As String)
        ' Without this between two ORDERBs on one table, the second gets the 96 refusal that
        ' ORDERB_refusals_write_nothing expects.
        Sql("UPDATE orderi SET ordertime = '00:00:00' WHERE tblname = @p", psTbl)
    End Sub

    ' RTNODR answers before it writes.
    Private Shared Function WaitFor(ByVal psWant As String, ByVal psSql As String, ParamArray pvArgs() As Object) As String
        Dim s As String = ""
        ' Polls up to 50 times, 100 ms apart (about five seconds). It returns the last value seen,
        ' so a failed assertion shows what the table held instead of a bare timeout.
        For i As Integer = 1 To 50
            s = Sql(psSql, pvArgs)
            If s = psWant Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return s
    End Function

    ''' <summary>
    ''' A handler of the program in this process with one INI setting (its field) changed, answering each
    ''' request (command + version + body) on its own port; its events go to mEvents.
    ''' </summary>
    Private Function SendWith(ByVal psField As String, ByVal psValue As String, ParamArray psRequests() As String) As List(Of String)
        Env.Ready()
        ' Port 0 lets the system pick a free loopback port, which is read back from LocalEndpoint
        ' for the client.
        Dim l As New TcpListener(IPAddress.Loopback, 0), r As New List(Of String)
        l.Start()
        Using h As New LorraTix.CClientHandle(l, 0, "X9", LorraTix.gCntStr, LorraTix.gCntStr, "Y")
            ' Overwrites the private String field by name on this one handler, without touching
            ' the INI. A wrong name makes GetField return Nothing, and the SetValue call then
            ' throws.
            GetType(LorraTix.CClientHandle).GetField(psField, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(h, psValue)
            AddHandler h.NotifyEvent, Sub(m) mEvents.Enqueue(m)
            ' A background thread runs the handler while this thread plays the handheld, so a
            ' handler that never returns cannot keep the test process alive.
            Dim th As New Threading.Thread(AddressOf h.RunHandle) With {.IsBackground = True}
            th.Start()
            Using c As New TcpClient("127.0.0.1", CType(l.LocalEndpoint, IPEndPoint).Port)
                Dim s As NetworkStream = c.GetStream(), rd As New StreamReader(s, Encoding.UTF8), ch As Integer
                ' A handler that never answers fails the test with an IOException after 20 s
                ' instead of hanging it.
                s.ReadTimeout = 20000
                For Each q As String In psRequests
                    ' Each request is framed as "TEST", then command, version and body, then
                    ' ChrW(3). Callers pass e.g. "ORDERB01" & Order(...).
                    Dim b() As Byte = Encoding.UTF8.GetBytes("TEST" & q & ChrW(3)), sb As New StringBuilder
                    s.Write(b, 0, b.Length)
                    ch = rd.Read()
                    ' Stops at the ETX terminator, any lower control character, or -1 at a closed
                    ' stream. The reply is stored without its terminator. The same reader carries
                    ' any buffered bytes over to the next request.
                    Do Until ch <= 3
                        sb.Append(ChrW(ch)) : ch = rd.Read()
                    Loop
                    r.Add(sb.ToString())
                Next
            End Using
        End Using
        l.Stop()
        Return r
    End Function

    '---------- one command each through the started program

    <Fact>
    Public Sub OPENTB_opens_each_table_with_its_head_and_open_line()
        ' One OPENTB opens both tables, named together with '#'.
        Table("OT1", 71, "1") : Table("OT2", 71, "2")
        Assert.Equal("TESTOPENTB00000000", Env.Send("OPENTB", "M7,OT1#OT2,3,2,1"))
        For Each t As String In {"OT1", "OT2"}
            ' The header's custtotal 5 is the two guest counts 3 + 2. orderpid is the table name
            ' plus "-1", matching the seqcount of 1 checked below.
            Assert.Equal(t & "-1|71|5|3|2|0.00|M7|InLine", Sql("SELECT concat_ws('|', orderpid, areano, custtotal, custcount01, custcount02, orderamt, remark, servid) FROM orderh WHERE tblname = @p AND opdate IS NULL AND billtime = ''", t))
            Assert.Equal(t & "-1|1|開桌|-|1.00|0.00|1|InLine", Sql("SELECT concat_ws('|', orderpid, listno, itemname, itemtype, qty, amt, remark, orderuserid) FROM orderi WHERE tblname = @p", t))
            Assert.Equal("1", Sql("SELECT seqcount FROM tblinfo WHERE tblname = @p", t))
        Next
    End Sub

    <Theory>
    <InlineData("M7", "LorraTix", "", "靠窗")>
    <InlineData("MPO9", "MPO9", "靠窗", "")>
    Public Sub OPNTBL_opens_a_table_from_tab_fields(ByVal psMember As String, ByVal psServID As String, ByVal psHeadRemark As String, ByVal psLineRemark As String)
        Dim t As String = "OP" & psMember
        ' The table number comes from the member's length, so the two cases get "2" and "4".
        Table(t, 72, CStr(psMember.Length))
        Assert.Equal("TESTOPNTBL00000000", Env.Send("OPNTBL", String.Join(vbTab, psMember, t, "2", "1", "靠窗")))
        Assert.Equal(t & "-1|3|" & psServID & "|" & psHeadRemark, Sql("SELECT concat_ws('|', orderpid, custtotal, servid, remark) FROM orderh WHERE tblname = @p", t))
        Assert.Equal("開桌|" & psLineRemark & "|" & psServID, Sql("SELECT concat_ws('|', itemname, remark, orderuserid) FROM orderi WHERE tblname = @p", t))
    End Sub

    <Fact>
    Public Sub ORDERB_creates_the_order_then_adds_to_it()
        Table("OB1", 73, "1")
        Assert.Equal("TESTORDERB00000000", Env.Send("ORDERB", Order("OB1", 300, Itm(1, "牛肉麵", "S1", 120, 2, "不辣", "KA"), Itm(2, "紅茶", "A1", 30, 2, "外帶", "KB/RK"))))
        ' POS01 is stored as "OS01". The amount 300 is 2 × 120 + 2 × 30.
        Assert.Equal("OB1-1|300.00|2|U1|OS01", Sql("SELECT concat_ws('|', orderpid, orderamt, custtotal, servid, posid) FROM orderh WHERE tblname = 'OB1'"))
        ' The "KB/RK" route splits the tea into a second line with ".." after its name, zero price
        ' and amount, and route PRK. Each route gains a "P" prefix. Here the A1 lines repeat their
        ' remark in servtype and the S1 line does not.
        Assert.Equal("1 牛肉麵 S1 2.00 120.00 240.00 PKA 不辣  U1;2 紅茶 A1 2.00 30.00 60.00 PKB 外帶 外帶 U1;2 紅茶.. A1 2.00 0.00 0.00 PKRK 外帶 外帶 U1", Rows("OB1"))
        Age("OB1")
        Assert.Equal("TESTORDERB00000000", Env.Send("ORDERB", Order("OB1", 100, Itm(3, "餃子", "S1", 50, 1, "", "KA"), Itm(4, "湯", "S1", 50, 1, "", "KA")).Replace("POS01;", "POS01" & vbTab & "加點;")))
        ' Still one header: the amount accumulates 300 + 100 = 400, and the new header remark
        ' replaces the old one.
        Assert.Equal("OB1-1|400.00|加點|1", Sql("SELECT concat_ws('|', orderpid, orderamt, remark, count(*) OVER ()) FROM orderh WHERE tblname = 'OB1'"))
        ' The added order's lines are numbered from 1 again.
        Assert.EndsWith(";1 餃子 S1 1.00 50.00 50.00 PKA   U1;2 湯 S1 1.00 50.00 50.00 PKA   U1", Rows("OB1"))
    End Sub

    <Fact>
    Public Sub ORDERB_for_table_MPO_writes_a_pre_order()
        ' MPO needs no table row. The reply carries the pre-order number after its 18-character
        ' prefix, which Mid(s, 19) extracts. The route "-KA" is stored without its dash.
        Dim s As String = Env.Send("ORDERB", Order("MPO", 150, Itm(1, "A", "S1", 50, 1, "", "-KA"), Itm(2, "B", "S1", 50, 2, "r2", "KB")).Replace("POS01;", "POS01" & vbTab & "明早;"))
        Assert.Matches("^TESTORDERB00000000MP\d{8}-\d{4}$", s)
        Assert.Equal("MPO|150.00|明早|U1|OS01", Sql("SELECT concat_ws('|', ordertype, amt, remark, userid, posid) FROM po_h WHERE orderno = @p", Mid(s, 19)))
        Assert.Equal("1 A 1.00 50.00 KA ;2 B 2.00 100.00 KB r2", Sql("SELECT string_agg(concat_ws(' ', listno, itemname, qty, amt, kptype, remark), ';' ORDER BY listno) FROM po_i WHERE orderno = @p", Mid(s, 19)))
    End Sub

    <Fact>
    Public Sub RTNODR_returns_part_of_a_line()
        Table("RT1", 74, "1")
        Env.Send("ORDERB", Order("RT1", 300, Itm(1, "牛肉麵", "S1", 120, 2, "", "KA"), Itm(2, "紅茶", "A1", 30, 2, "", "KB")))
        ' The first line written is the two-bowl one at 120.
        Dim iRno As Integer = CInt(Sql("SELECT min(rno) FROM orderi WHERE tblname = 'RT1'"))
        ' The body holds the line's rno, the quantity to return, the POS id, the remark and the
        ' user.
        Assert.Equal("TESTRTNODR00000000", Env.Send("RTNODR", String.Join(vbTab, iRno, "1", "POS9", "退一碗", "U2")))
        ' 300 − 120 = 180. Polled because the reply comes before the write.
        Assert.Equal("180.00", WaitFor("180.00", "SELECT orderamt FROM orderh WHERE tblname = 'RT1'"))
        ' The return is a new line marked 'D' with negative quantity and amount. The original
        ' line's delmark becomes "1".
        Assert.Equal("1 牛肉麵 S1 -1.00 120.00 -120.00 PKA 退一碗  U2", Sql("SELECT concat_ws(' ', listno, itemname, itemtype, qty, price, amt, kport, remark, servtype, orderuserid) FROM orderi WHERE tblname = 'RT1' AND delmark = 'D'"))
        Assert.Equal("1", Sql("SELECT delmark FROM orderi WHERE rno = @p", iRno))
    End Sub

    <Fact>
    Public Sub ORDLST_asks_for_the_list_of_the_newest_open_order()
        Table("OL1", 75, "1")
        Env.Send("OPENTB", "M,OL1,2,0,0")
        Assert.Equal("TESTORDLST00000000", Env.Send("ORDLST", "OL1"))
    End Sub

    <Fact>
    Public Sub QRYORD_answers_the_unbilled_lines_as_json()
        Table("OQ1", 75, "2")
        Env.Send("ORDERB", Order("OQ1", 80, Itm(1, "A", "S1", 50, 1, "少冰", "KA"), Itm(2, "B", "A1", 15, 2, "", "KB")))
        ' A reference check number marks line A as billed, so only B is answered. Its amt 30 is 15
        ' × 2.
        Sql("UPDATE orderi SET refcheckno = 'C1' WHERE tblname = 'OQ1' AND itemname = 'A'")
        Assert.Equal("[{""itemname"":""B"",""itemtype"":""A1"",""pricecap"":"""",""qty"":2,""amt"":30,""remark"":"""",""iss2"":""""}]", Env.Send("QRYORD", "OQ1"))
        Assert.Equal("[]", Env.Send("QRYORD", "OQ9"))
        ' The server's default standard-conforming strings keep one backslash, which the JSON
        ' answer must double.
        Sql("UPDATE orderi SET remark = 'no\ice' WHERE tblname = 'OQ1' AND itemname = 'B'")
        Assert.Contains("""remark"":""no\\ice""", Env.Send("QRYORD", "OQ1"))

    End Sub

    <Fact>
    Public Sub CSBELL_writes_a_call()
        Assert.Equal("TESTCSBELL00000000", Env.Send("CSBELL", "OCB" & vbTab & "加水" & vbTab & "1"))
        ' 't' is how PostgreSQL renders a true boolean inside concat_ws.
        Assert.Equal("加水|1|t|t", Sql("SELECT concat_ws('|', calldscp, calltype, calldate::date = current_date, filedate > now() - interval '1 minute') FROM callbell WHERE tblname = 'OCB'"))
    End Sub

    <Fact>
    Public Sub ECHOSV_answers_and_an_unknown_command_does_not()
        Assert.Matches("^TESTECHOSV00000000\d+$", Env.Send("ECHOSV", ""))
        ' The refusal echoes the whole request, version digits and body included.
        Assert.Equal("TESTNOSUCHE0Unknown_Message:TESTNOSUCH01x", Env.Send("NOSUCH", "x"))
    End Sub

    '---------- the rules and error branches

    <Theory>
    <InlineData("OPENTB", "OTX", Nothing, "M,OTX,2,0,0", "TESTOPENTB00000000", 0)>
    <InlineData("OPENTB", "OTC", "C", "M,OTC,2,0,0", "TESTOPENTB00000000", 0)>
    <InlineData("OPENTB", "OTF", "", "M,OTF", "TESTOPENTB99000000", 0)>
    <InlineData("OPENTB", "OTO", "", "M,OTO#OTO,2,0,0", "TESTOPENTB99000000桌號已開桌:OTO", 1)>
    <InlineData("OPNTBL", "OPX", Nothing, "M" & vbTab & "OPX" & vbTab & "2", "TESTOPNTBL91000000本桌號不存在:OPX", 0)>
    <InlineData("OPNTBL", "OPO", "", "M" & vbTab & "OPO#OPO" & vbTab & "2", "TESTOPNTBL92000000桌號已開桌:OPO", 1)>
    <InlineData("ORDLST", "OLE", "", "OLE", "TESTORDLST91000000空桌無法列印", 0)>
    Public Sub Table_commands_refuse_with_their_codes(ByVal psCmd As String, ByVal psTbl As String, ByVal psStatus As String, ByVal psBody As String, ByVal psReply As String, ByVal piHeads As Integer)
        ' A Nothing status leaves the table out of tblinfo altogether.
        If psStatus IsNot Nothing Then Table(psTbl, 76, "1", psStatus)
        Assert.Equal(psReply, Env.Send(psCmd, psBody))
        ' A table named twice in one body is opened once before the repeat is refused, so one
        ' header stays.
        Assert.Equal(piHeads.ToString(), Sql("SELECT count(*) FROM orderh WHERE tblname = @p", psTbl))
    End Sub

    <Fact>
    Public Sub ORDERB_refusals_write_nothing()
        Table("OR1", 77, "1")
        ' An unknown table is refused with 91 before anything is written.
        Assert.Equal("TESTORDERB91000000本桌號不存在", Env.Send("ORDERB", Order("ORX", 50, Itm(1, "A", "S1", 50, 1, "", "KA"))))
        Assert.Equal("TESTORDERB00000000", Env.Send("ORDERB", Order("OR1", 50, Itm(1, "A", "S1", 50, 1, "", "KA"))))
        ' The same order within a second gets 96 and names the existing order.
        Assert.Equal("TESTORDERB96000000不允許1秒內重覆點單OR1-1", Env.Send("ORDERB", Order("OR1", 50, Itm(1, "A", "S1", 50, 1, "", "KA"))))
        Age("OR1")
        ' a short item record fails after the first line: the lines and the header's amount roll back
        Assert.Equal("TESTORDERB99000000", Env.Send("ORDERB", Order("OR1", 70, Itm(2, "B", "S1", 50, 1, "", "KA"), "I" & vbTab & "3" & vbTab & "C")))
        ' Only the first order's line and amount remain. No open-table line exists because the
        ' table was never opened.
        Assert.Equal("50.00|1", Sql("SELECT concat_ws('|', orderamt, (SELECT count(*) FROM orderi WHERE tblname = 'OR1')) FROM orderh WHERE tblname = 'OR1'"))
    End Sub

    <Theory>
    <InlineData("DELETE FROM orderi WHERE rno = @p", 1, "查不到原點單項目")>
    <InlineData("SELECT @p", 3, "退菜數量超過已點數量")>
    <InlineData("UPDATE orderi SET delmark = 'D' WHERE rno = @p", 1, "本項目不可退單")>
    <InlineData("UPDATE orderi SET filedate = now() - interval '6 minutes' WHERE rno = @p", 1, "超過可退單時間")>
    Public Sub RTNODR_refuses_what_cannot_be_returned(ByVal psSetup As String, ByVal piQty As Integer, ByVal psMsg As String)
        ' A bare line with quantity 2 is inserted straight into the table. Each case then spoils
        ' it in one way before asking to return it.
        Dim iRno As Integer = CInt(Sql("INSERT INTO orderi (orderpid, tblname, itemname, qty, price, amt) VALUES ('RTX-1', 'RTX', 'A', 2, 10, 20) RETURNING rno"))
        ' "SELECT @p" changes nothing, so that case fails only because 3 exceeds the 2 ordered.
        Sql(psSetup, iRno)
        Assert.Equal("TESTRTNODR99000000" & psMsg, Env.Send("RTNODR", String.Join(vbTab, iRno, piQty, "POS9", "")))
        ' A refusal writes no return line after the original.
        Assert.Equal("0", Sql("SELECT count(*) FROM orderi WHERE rno > @p AND tblname = 'RTX'", iRno))
    End Sub

    ' Settings only the INI gives (CustCode, POrder, OpenTableCheck): a handler in this process. MsgOrderC1
    ' writes no second line for a dual route "KB/RK", MsgOrderB (CustCode TB) does.
    <Theory>
    <InlineData("msCustCode", "C1", "^TESTORDERB00000000$", 2, 0)>
    <InlineData("msCustCode", "TB", "^TESTORDERB00000000$", 3, 0)>
    <InlineData("msPOrder", "Y", "^TESTORDERB00000000MP\d{8}-\d{4}$", 0, 2)>
    <InlineData("msOpenTableCheck", "Y", "^TESTORDERB93000000本桌號尚未開桌$", 0, 0)>
    Public Sub ORDERB_takes_the_route_the_INI_sets(ByVal psField As String, ByVal psValue As String, ByVal psReply As String, ByVal piLines As Integer, ByVal piPreOrder As Integer)
        ' The name makes each case's table distinct. For example, msCustCode and C1 give "OIC110",
        ' since "msCustCode" has 10 characters.
        Dim t As String = "OI" & psValue & psField.Length
        Table(t, 78, CStr(psField.Length))
        Dim s As String = SendWith(psField, psValue, "ORDERB01" & Order(t, 110, Itm(1, "A", "S1", 50, 1, "", "KA"), Itm(2, "B", "A1", 30, 2, "", "KB/RK")))(0)
        Assert.Matches(psReply, s)
        Assert.Equal(piLines.ToString(), Sql("SELECT count(*) FROM orderi WHERE tblname = @p", t))
        ' Replies without an order number make Mid(s, 19) empty, so those cases expect no
        ' pre-order lines.
        Assert.Equal(piPreOrder.ToString(), Sql("SELECT count(*) FROM po_i WHERE orderno = @p", Mid(s, 19)))
        ' The handler reports the order id and its latest order time whenever it wrote lines.
        If piLines > 0 Then Assert.Contains("ORDER:" & Sql("SELECT concat(orderpid, ',', max(ordertime)) FROM orderi WHERE tblname = @p GROUP BY orderpid", t), mEvents)
    End Sub

    <Fact>
    Public Sub ORDERB_C1_counts_only_item_lines_against_the_item_limit()
        Table("OC10", 78, "9")
        Dim a() As String = Enumerable.Range(1, 10).Select(Function(i) Itm(1, "N" & i, "S1", 10, 1, "", "KA")).ToArray()
        ' The trailing ";" adds an empty record after the ten items. All ten are still written, so
        ' that record is not counted as an item.
        Assert.Equal("TESTORDERB00000000", SendWith("msCustCode", "C1", "ORDERB01" & Order("OC10", 100, a) & ";")(0))
        Assert.Equal("10", Sql("SELECT count(*) FROM orderi WHERE tblname = 'OC10'"))
    End Sub

    <Fact>
    Public Sub PassCodeCheck_opens_with_a_code_that_orders_must_bring()

        Table("PC1", 79, "5")
        Assert.Equal("TESTOPNTBL00000000", SendWith("msPassCodeCheck", "Y", "OPNTBL01M" & vbTab & "PC1" & vbTab & "2")(0))
        ' The expected code is ("5" & the last two characters of OPDATE & "79") × 3, built from
        ' the table and area numbers. For example, an OPDATE ending in "14" gives 51479 × 3 =
        ' 154437.
        Dim sCode As String = CStr(CLng("5" & Right(Sql("SELECT paramvalue FROM xxparam WHERE paramid = 'OPDATE'"), 2) & "79") * 3)
        Assert.Equal(sCode, Sql("SELECT servid FROM orderh WHERE tblname = 'PC1'"))
        Assert.Contains("OPNTBLPC1," & sCode, mEvents)
        Age("PC1")
        ' All three requests share one handler. The first order keeps user U1 and is refused, and
        ' the second carries the code in U1's place.
        Dim a As List(Of String) = SendWith("msPassCodeCheck", "Y", "ORDERB01" & Order("PC1", 50, Itm(1, "A", "S1", 50, 1, "", "KA")),
                                            "ORDERB01" & Order("PC1", 50, Itm(1, "A", "S1", 50, 1, "", "KA")).Replace("U1", sCode), "ORDLST01PC1")
        Assert.Equal({"TESTORDERB99000000點餐認證碼錯誤", "TESTORDERB00000000", "TESTORDLST00000000"}, a)
        Assert.Contains("ORDER:PC1-1,LIST", mEvents)
    End Sub

    ' CustApp LION (xxPARAM, read as a handler starts) adds a set's sub-items after its S1 line.
    <Fact>
    Public Sub ORDERT_for_LION_numbers_the_next_line_after_a_sets_sub_items()
        ' Clears rows left by earlier runs, then builds a set whose two Q1 sub-items name it in
        ' their remark.
        Sql("DELETE FROM menuitem WHERE typeno = 961; DELETE FROM menutype WHERE typeno = 961; DELETE FROM po_h WHERE orderno = 'LN1'; DELETE FROM po_i WHERE orderno = 'LN1';" &
            "INSERT INTO menutype (typeno, typename) VALUES (961, '套餐');" &
            "INSERT INTO menuitem (typeno, itemname, itemcode, itemtype, remark, price1) VALUES (961, 'Set A', 'LNI1', 'S1', '', 200), (961, 'Soup', '', 'Q1', 'Set A', 0), (961, 'Rice', '', 'Q1', 'Set A', 0);" &
            "INSERT INTO xxparam (paramid, paramvalue) VALUES ('CustApp', 'LION')")
        Try
            ' The parameter is inserted before the handler starts, because it is read then.
            Assert.Equal("TESTORDERT00000000LN1", SendWith("msCustAPP", "LION", "ORDERT01UE|LN1|2026/12/14|2026/12/14|19:00|Wu|230|0||addr;LNI1|Set A|1|200|200||S1;LNIX|Tea|1|30|30|;2")(0))
        Finally
            ' Removed even when the send fails, so other tests never see LION.
            Sql("DELETE FROM xxparam WHERE paramid = 'CustApp'")
        End Try
        Assert.Equal("4|4", Sql("SELECT count(DISTINCT listno) || '|' || max(listno) FILTER (WHERE itemname = 'Tea') FROM po_i WHERE orderno = 'LN1'"))
    End Sub
End Class
