Imports System.Text

''' <summary>
''' frmTM88's kitchen lists and strips, packing slips, pre-order slips and take-away tickets, called
''' as the point-of-sale program calls them, on open orders of tables KT.. put into the database.
''' </summary>
<Collection("LorraTix")>
Public Class KitchenTests
    ''' <summary>
    ''' The same time is written as ordertime on every row that NewOrder inserts and is passed to
    ''' each print call, so the print calls find this round; the lists show it as "12:30".
    ''' </summary>
    Private Const T As String = "12:30:00"
    ''' <summary>
    ''' The fields follow NewOrder's item layout: name, type, qty, price, kport, kptype. All but Tea
    ''' sit on port KP1, so PrintKPort with "KP1" prints them.
    ''' </summary>
    Private Shared ReadOnly Noodles As Object() = {"牛肉麵", "", 2, 150, "KP1", "K1"}
    ''' <summary>
    ''' Type A1 and its place right after Noodles make the asserts expect it indented under Noodles
    ''' ("-加蛋", "/加蛋", "(加蛋)"), not as a line of its own.
    ''' </summary>
    Private Shared ReadOnly Egg As Object() = {"加蛋", "A1", 1, 10, "KP1", "K1"}
    Private Shared ReadOnly Rice As Object() = {"炒飯", "", 1, 120, "KP1", "K1"}
    ''' <summary>
    ''' Tea is the only row on port BP1 with kptype B1. The kitchen asserts expect it missing, and
    ''' the drinks list (Print_KList with True) expects only it.
    ''' </summary>
    Private Shared ReadOnly Tea As Object() = {"紅茶", "", 2, 30, "BP1", "B1"}

    ''' <summary>A fresh open order of table pid's part before "-": items (name, type, qty, price, kport, kptype[, servtype[, remark]]).</summary>
    Private Shared Sub NewOrder(pid As String, area As Integer, tblno As String, ParamArray items()() As Object)
        Env.Ready()
        ' Both tables are cleared first, so calling NewOrder again on the same pid rebuilds the
        ' rows without the ksmark a print left on them.
        Env.Sql("DELETE FROM orderi WHERE orderpid = @p; DELETE FROM orderh WHERE orderpid = @p", pid)
        ' tblname is the pid up to "-" ("KT1-1" gives "KT1"). custtotal 2 and user U1 are what the
        ' headers print as "客數: 2" and "人員: U1".
        Env.Sql("INSERT INTO orderh (orderpid, tblname, tblno, areano, custtotal, orderdate, userid) VALUES (@p, @p1, @p2, @p3, 2, current_date, 'U1')",
                pid, pid.Split("-"c)(0), tblno, area)
        For i As Integer = 0 To items.Length - 1
            ' Padding with two empty strings makes it(6) servtype and it(7) remark exist for
            ' six-field items such as Noodles. An eight-field item keeps its own values at those
            ' places, and the padding is never read.
            Dim it() As Object = items(i).Concat({"", ""}).ToArray()
            ' amt is computed in SQL as qty times price (Noodles 2 × 150 = 300). listno i + 1
            ' keeps the items in the order passed, which is the line order the asserts check.
            Env.Sql("INSERT INTO orderi (orderpid, orderdate, ordertime, orderuserid, listno, itemname, itemtype, qty, price, amt, kport, refkptype, servtype, remark, tblname) " &
                    "VALUES (@p, current_date, @p1, 'U1', @p2, @p3, @p4, @p5, @p6, @p5 * @p6, @p7, @p8, @p9, @p10, @p11)",
                    pid, T, i + 1, it(0), it(1), CDec(it(2)), CDec(it(3)), it(4), it(5), it(6), it(7), pid.Split("-"c)(0))
        Next
    End Sub

    ''' <summary>Runs the action with xxPARAM key = value (read by New frmTM88 and at print time).</summary>
    Private Shared Sub WithParam(key As String, value As String, action As Action)
        Env.Ready()
        ' The Finally deletes the row even when the action's asserts throw, so the parameter does
        ' not reach later tests in the collection.
        Env.Sql("INSERT INTO xxparam (paramid, paramvalue) VALUES (@p, @p1)", key, value)
        Try
            action()
        Finally
            Env.Sql("DELETE FROM xxparam WHERE paramid = @p", key)
        End Try
    End Sub

    ''' <summary>Runs the action with the saved print settings AP7/KP key = "Y".</summary>
    Private Shared Sub WithSettings(keys As String(), action As Action)
        ' SaveSetting writes VB application settings under "AP7"/"KP". They are cleared back to ""
        ' in the Finally rather than deleted.
        For Each k In keys : SaveSetting("AP7", "KP", k, "Y") : Next
        Try
            action()
        Finally
            For Each k In keys : SaveSetting("AP7", "KP", k, "") : Next
        End Try
    End Sub

    ''' <summary>The raw documents (.prn) of a printer, decoded as EscP_Text encodes them.</summary>
    Private Shared Function Raw(printer As String) As List(Of String)
        ' The files are sorted by name before being read, so the list order follows their file
        ' names. It is used where the asserts need the raw escape bytes, such as ESC @ at the
        ' start and GS V 1 at the end.
        Return Directory.GetFiles(Path.Combine(Env.Spool, printer), "*.prn").OrderBy(Function(f) f).
            Select(Function(f) Encoding.Default.GetString(File.ReadAllBytes(f))).ToList()
    End Function

    Private Shared Function KSMark(pid As String, name As String) As String
        Return CStr(Env.Sql("SELECT ksmark FROM orderi WHERE orderpid = @p AND itemname = @p1", pid, name))
    End Function

    ''' <summary>
    ''' Env.NewPrinter is called on every use, and the asserts after a second call on the same
    ''' printer see only the second call's documents (137, 145–149).
    ''' </summary>
    Private Shared Function KPort(pid As String, printer As String, list As String, item As String) As List(Of String)
        Env.NewPrinter(printer)
        Using f As New LorraTix.frmTM88
            ' Port "KP1" selects the rows of that port, so Tea (BP1) never appears. list "Y" adds
            ' the port list, and item "Y" adds one strip per dish.
            Assert.True(f.PrintKPort(pid, T, "KP1", printer, list, item, False))
        End Using
        Return Env.Printed(printer)
    End Function

    <Fact>
    Public Sub Print_KList_prints_kitchen_list_and_drinks_list()
        NewOrder("KT1-1", 1, "1", Noodles, Egg, Rice, Tea)
        Env.NewPrinter("KTK")
        Using f As New LorraTix.frmTM88
            ' Without the fourth argument the kitchen list (菜口單) prints. With True at 75 the
            ' drinks list (飲料單) prints, so the printer holds two documents.
            Assert.True(f.Print_KList("KT1-1", T, "KTK"))
            Assert.True(f.Print_KList("KT1-1", T, "KTK", True))
        End Using
        Dim docs = Env.Printed("KTK")
        Assert.Equal(2, docs.Count)
        Assert.Contains("[菜口單] KT1-1" & vbLf & "點單: 12:30    人員: U1" & vbLf & "客數: 2", docs(0))
        Assert.Contains("牛肉麵 | 2" & vbLf & " | -加蛋 " & vbLf & "炒飯 | 1" & vbLf, docs(0))
        ' The vsprinter list counts 2 for the three KP1 rows, while the ESC/POS list at 104 shows
        ' 3 for the same rows.
        Assert.Contains("<共2項>", docs(0))
        ' "[CUT]" closes each captured vsprinter document, where the raw route ends with GS V 1
        ' instead.
        Assert.EndsWith("[CUT]" & vbLf, docs(0))
        Assert.DoesNotContain("紅茶", docs(0))
        Assert.Contains("[飲料單] KT1-1", docs(1))
        Assert.Contains("紅茶 | 2" & vbLf, docs(1))
        Assert.DoesNotContain("牛肉麵", docs(1))
    End Sub

    <Fact>
    Public Sub Print_KList_with_PrintOKESC_prints_kitchen_as_escpos_and_drinks_still_on_vsprinter()
        NewOrder("KT2-1", 1, "1", Noodles, Egg, Rice, Tea)
        Env.NewPrinter("KTE")
        WithSettings({"PrintOKESC"}, Sub()
                                         Using f As New LorraTix.frmTM88
                                             Assert.True(f.Print_KList("KT2-1", T, "KTE"))
                                             Assert.True(f.Print_KList("KT2-1", T, "KTE", True))
                                         End Using
                                     End Sub)
        ' Only the kitchen list becomes a raw .prn with PrintOKESC. The drinks list still goes the
        ' vsprinter way, and Env.Printed returns it second at 107.
        Dim doc As String = Assert.Single(Raw("KTE"))
        ' ESC @ (27, "@") starts the raw document, the ESC/POS initialise command. Lines there end
        ' in vbCrLf and use " X " instead of " | ".
        Assert.StartsWith(ChrW(27) & "@", doc)
        Assert.Contains("<菜口單>", doc)
        Assert.Contains("KT2-1" & vbCrLf, doc)
        Assert.Contains("牛肉麵 X 2" & vbCrLf & " (加蛋) X 1" & vbCrLf & "炒飯 X 1" & vbCrLf, doc)
        Assert.Contains("<共計3項>", doc)
        Assert.EndsWith(ChrW(29) & "V" & ChrW(1), doc)
        Assert.DoesNotContain("紅茶", doc)
        Assert.Contains("紅茶 | 2", Env.Printed("KTE")(1))
    End Sub

    <Fact>
    Public Sub PrintKPort_prints_port_list_and_a_strip_per_dish_and_marks_them()
        NewOrder("KT3-1", 1, "1", Noodles, Egg, Rice, Tea)
        ' With list and strips on there are three documents: the port list, the Noodles strip
        ' (with Egg) and the Rice strip.
        Dim docs = KPort("KT3-1", "KTP", "Y", "Y")
        Assert.Equal(3, docs.Count)
        Assert.StartsWith("KTP     K1", docs(0))
        Assert.Contains("牛肉麵 | 2" & vbLf & " | -加蛋  | " & vbLf & "炒飯 | 1" & vbLf, docs(0))
        Assert.Contains("[共3項]      人數: 2", docs(0))
        Assert.DoesNotContain("紅茶", docs(0))
        ' Printing marks each strip's rows in ksmark. The asserts expect four digits, not "0000",
        ' Rice's mark one above Noodles' (for example 0007 then 0008), Egg sharing Noodles' mark
        ' and unprinted Tea left "".
        Dim m1 As String = KSMark("KT3-1", "牛肉麵"), m2 As String = KSMark("KT3-1", "炒飯")
        Assert.Matches("^\d{4}$", m1)
        Assert.NotEqual("0000", m1)
        Assert.Equal(CInt(m1) + 1, CInt(m2))
        Assert.Equal(m1, KSMark("KT3-1", "加蛋"))
        Assert.Equal("", KSMark("KT3-1", "紅茶"))
        ' A strip's head is the kptype, "-", its mark and the pid, so each strip can be matched to
        ' its ksmark.
        Assert.StartsWith("K1-" & m1 & "  KT3-1", docs(1))
        Assert.Contains("牛肉麵 | 2" & vbLf & " | /加蛋" & vbLf, docs(1))
        Assert.StartsWith("K1-" & m2 & "  KT3-1", docs(2))
        Assert.Contains("炒飯 | 1" & vbLf, docs(2))
    End Sub

    <Fact>
    Public Sub PrintKPort_strips_show_prices_with_xxPARAM_KPPrintPrice()
        NewOrder("KT11-1", 1, "1", Noodles, Rice)
        ' Without KPPrintPrice no "(price)" follows the name. With list "N" only strips print, so
        ' index 0 is the Noodles strip.
        Assert.DoesNotContain("牛肉麵(150)", KPort("KT11-1", "KTQ", "N", "Y")(0))
        NewOrder("KT11-1", 1, "1", Noodles, Rice)
        ' The lowercase "y" is enough to turn prices on. Noodles then prints "(150)" and Rice
        ' "(120)".
        WithParam("KPPrintPrice", "y", Sub() Assert.StartsWith("K1-", KPort("KT11-1", "KTQ", "N", "Y")(0)))
        Dim docs = Env.Printed("KTQ")
        Assert.Contains("牛肉麵(150)", docs(0))
        Assert.Contains("炒飯(120)", docs(1))
    End Sub

    <Fact>
    Public Sub PrintKPort_reprints_marked_strips_with_their_mark_and_keeps_it()
        NewOrder("KT7-1", 1, "1", Noodles, Rice)
        Assert.Equal(2, KPort("KT7-1", "KTR", "N", "Y").Count)
        Dim m1 As String = KSMark("KT7-1", "牛肉麵"), m2 As String = KSMark("KT7-1", "炒飯")
        ' The rows now carry marks, so the second print is a reprint: "補" goes before the existing
        ' mark, and 150 checks that the mark is not redrawn.
        Dim docs = KPort("KT7-1", "KTR", "N", "Y")
        Assert.StartsWith("K1-補" & m1 & "  KT7-1", docs(0))
        Assert.StartsWith("K1-補" & m2 & "  KT7-1", docs(1))
        Assert.Equal(m1, KSMark("KT7-1", "牛肉麵"))
    End Sub

    <Theory>
    <InlineData("T")>
    <InlineData("S")>
    <InlineData("G")>
    <InlineData("Y")>
    Public Sub PrintKPort_sorted_list_keeps_every_dish_and_strip(sort As String)
        NewOrder("KT6-1", 1, "1", Noodles, Egg, Rice)
        Dim docs As List(Of String) = Nothing
        ' docs is assigned inside the lambda so it can be read after WithParam has deleted the
        ' parameter.
        WithParam("KPSortByType", sort, Sub() docs = KPort("KT6-1", "KTS", "Y", "Y"))
        Assert.Equal(3, docs.Count)
        Assert.Contains("牛肉麵 | 2", docs(0))
        Assert.Contains("炒飯 | 1", docs(0))
        Assert.Contains("牛肉麵 | 2", docs(1))
        Assert.Contains("炒飯 | 1", docs(2))
    End Sub

    <Fact>
    Public Sub PrintKPort_with_HideTimeMark_hides_list_number_and_shortens_strip_number()
        NewOrder("KT8-1", 1, "1", Noodles, Rice)
        Dim docs As List(Of String) = Nothing
        WithParam("HideTimeMark", "Y", Sub() docs = KPort("KT8-1", "KTH", "Y", "Y"))
        ' With HideTimeMark the list head goes from kptype straight to "出菜單" and a line break, so
        ' no list number is printed.
        Assert.StartsWith("KTH     K1出菜單" & vbLf, docs(0))
        ' The strip number becomes "K1--C" plus the mark's last two digits (mark 0042 gives
        ' "K1--C42"), and the table name "KT8" stands where the pid was.
        Assert.StartsWith("K1--C" & Right(KSMark("KT8-1", "炒飯"), 2) & "  KT8 ", docs(2))
    End Sub

    <Theory>
    <InlineData("RED", "", True)>
    <InlineData("", "!急", False)>
    Public Sub PrintKPort_prints_red_strips_for_red_area_or_bang_remark(areaRemark As String, remark As String, riceRed As Boolean)
        ' The order is put in area 77 so that 183's tblarea row applies. Only Noodles gets the
        ' remark from the case.
        NewOrder("KT10-1", 77, "1", {"牛肉麵", "", 2, 150, "KP1", "K1", "", remark}, Rice)
        Env.Sql("DELETE FROM tblarea WHERE areano = 77; INSERT INTO tblarea (areano, remark) VALUES (77, @p)", areaRemark)
        Dim docs = KPort("KT10-1", "KTRED", "N", "Y")
        ' Both cases must print Noodles red. Area remark "RED" makes every strip red, while a
        ' remark starting "!" reds only its own strip, so Rice is red only in the first case.
        Assert.StartsWith("<RED>" & vbLf & "K1-", docs(0))
        Assert.Contains("牛肉麵", docs(0))
        Assert.Equal(riceRed, docs(1).StartsWith("<RED>"))
        Assert.Contains("炒飯 | 1", docs(1))
    End Sub

    <Theory>
    <InlineData("", "牛肉麵 [少辣] | 2" & vbLf & "炒飯")>
    <InlineData("LANRAREL", "牛肉麵 | 2" & vbLf & " | 少辣" & vbLf & "炒飯")>
    Public Sub Print_KList_puts_item_remark_by_CustApp(app As String, expected As String)
        ' CustApp "" puts the remark in brackets on the item line. "LANRAREL" prints it on its own
        ' line after the item.
        NewOrder("KT9-1", 1, "1", {"牛肉麵", "", 2, 150, "KP1", "K1", "", "少辣"}, Rice)
        Env.NewPrinter("KTC")
        WithParam("CustApp", app, Sub()
                                      Using f As New LorraTix.frmTM88
                                          Assert.True(f.Print_KList("KT9-1", T, "KTC"))
                                      End Using
                                  End Sub)
        Assert.Contains(expected, Assert.Single(Env.Printed("KTC")))
    End Sub

    <Fact>
    Public Sub PrintPack_prints_takeaway_order_with_customer()
        ' Area 91 and tblno "4" are the take-away order's head. The pack slip lists Egg under
        ' Noodles as " (加蛋)".
        NewOrder("KT4-1", 91, "4", Noodles, Egg, Rice)
        ' The customer's custname equals the order's tblname KT4. With PrintPackAddr Y the slip
        ' prints this customer's name, phone, address and remark at 219.
        Env.Sql("DELETE FROM cust WHERE custname = 'KT4'; INSERT INTO cust (custno, custname, tel1, billaddr1, remark1) VALUES ('C9', 'KT4', '0911', '中山路1號', '按門鈴')")
        Env.NewPrinter("KTPK")
        WithParam("PrintPackAddr", "Y", Sub()
                                            Using f As New LorraTix.frmTM88
                                                Assert.True(f.PrintPack("KT4-1", T, "KTPK"))
                                            End Using
                                        End Sub)
        Dim doc As String = Assert.Single(Env.Printed("KTPK"))
        Assert.Contains("  <打包單>" & vbLf & "KT4-1" & vbLf & "點單:12:30  人員:U1      客數:2", doc)
        Assert.Contains("牛肉麵 | 2" & vbLf & " (加蛋) | 1" & vbLf & "炒飯 | 1" & vbLf, doc)
        Assert.Contains("<項3, 份數:3>", doc)
        Assert.Contains("客戶:KT4" & vbLf & "電話:0911" & vbLf & "地址:中山路1號" & vbLf & "備註:按門鈴", doc)
        Assert.EndsWith("[CUT]" & vbLf, doc)
    End Sub

    <Theory>
    <InlineData("PrintPack58mm,PrintPackESC", 28)>
    <InlineData("PrintPackESC", 39)>
    <InlineData("PrintPack58mm", 0)>
    Public Sub PrintPack_routes_by_settings_and_leaves_dine_in_items_off(keys As String, rule As Integer)
        ' Soup is the only 內用 row, and the pack slip must leave it off (246) on every route. The
        ' two 外帶 rows stay.
        NewOrder("KT5-1", 1, "5", {"牛肉麵", "", 2, 150, "KP1", "K1", "外帶"}, {"湯", "", 1, 50, "KP1", "K1", "內用"}, {"炒飯", "", 1, 120, "KP1", "K1", "外帶"})
        Env.NewPrinter("KTPR")
        WithSettings(keys.Split(","c), Sub()
                                           Using f As New LorraTix.frmTM88
                                               Assert.True(f.PrintPack("KT5-1", T, "KTPR"))
                                           End Using
                                       End Sub)
        Dim doc As String
        ' rule 0 marks the 58mm-only case, which prints through the vsprinter capture. The two ESC
        ' cases write raw .prn files whose dash rule is 28 wide with 58mm and 39 without.
        If rule = 0 Then
            doc = Assert.Single(Env.Printed("KTPR"))
            Assert.Contains("牛肉麵 | 2" & vbLf & "炒飯 | 1" & vbLf, doc)
        Else
            doc = Assert.Single(Raw("KTPR"))
            Assert.Contains(vbCrLf & New String("-"c, rule) & vbCrLf, doc)
            ' A regex is used because the raw route pads name and quantity with a varying run of
            ' spaces.
            Assert.Matches("牛肉麵 +2\r\n炒飯 +1\r\n", doc)
            ' 3 portions come from Noodles 2 and Rice 1. The soup's 1 is not counted.
            Assert.Contains("<共 3份>", doc)
        End If
        Assert.Contains("<打包單>", doc)
        Assert.DoesNotContain("湯", doc)
    End Sub

    Private Shared Sub NewPreOrder()
        Env.Ready()
        ' Delete and insert make KTPO1 the same every run. Egg is on price 0, Rice carries the
        ' line remark 不要蔥, and the head has deposit 100 and remark 少辣.
        Env.Sql("DELETE FROM po_i WHERE orderno = 'KTPO1'; DELETE FROM po_h WHERE orderno = 'KTPO1'")
        Env.Sql("INSERT INTO po_h (orderno, orderdate, custname, tel1, shiptel2, shipdate, shiptime, amt, payedamt, remark) VALUES ('KTPO1', '2030-01-02', '王小明', '0912', '0988', '2030-01-03', '18:00', 420, 100, '少辣')")
        Env.Sql("INSERT INTO po_i (orderno, listno, itemname, itemtype, qty, price, amt, remark) VALUES ('KTPO1', 1, '牛肉麵', '', 2, 150, 300, ''), ('KTPO1', 2, '加蛋', 'A1', 1, 0, 0, ''), ('KTPO1', 3, '炒飯', '', 1, 120, 120, '不要蔥')")
        Env.NewPrinter("KTMPO")
    End Sub

    <Fact>
    Public Sub PrintOrderMPO_prints_preorder()
        NewPreOrder()
        Using f As New LorraTix.frmTM88
            Assert.True(f.PrintOrderMPO("KTPO1", "KTMPO"))
        End Using
        Dim doc As String = Assert.Single(Env.Printed("KTMPO"))
        ' The MPO slip heads with the customer, shiptime, payedamt as deposit and the head remark,
        ' then the order number.
        Assert.StartsWith("MPO預點單" & vbLf & "[王小明]" & vbLf & "時間: 18:00" & vbLf & "訂金: 100" & vbLf & "  少辣" & vbLf & "預點單 - KTPO1", doc)
        ' A line remark follows its item as " -> remark". Egg prints as " (加蛋)" under Noodles.
        Assert.Contains("牛肉麵 | 2" & vbLf & " (加蛋) | 1" & vbLf & "炒飯 | 1" & vbLf & " -> 不要蔥" & vbLf, doc)
        ' orderdate prints with slashes after the item count.
        Assert.Contains("<共3項>" & vbLf & "[2030/01/02]", doc)
    End Sub

    <Fact>
    Public Sub Print_PH_prints_preorder()
        NewPreOrder()
        Using f As New LorraTix.frmTM88
            Assert.True(f.Print_PH("KTMPO", "KTPO1"))
        End Using
        Dim doc As String = Assert.Single(Env.Printed("KTMPO"))
        ' Print_PH shows shipdate (2030/01/03), not orderdate, on the date line.
        Assert.Contains(" 日期單號: 2030/01/03 " & vbLf & " 交貨時間: 18:00", doc)
        ' Each line carries qty and amt. Egg's 0 amount still prints.
        Assert.Contains("牛肉麵 | 2 | 300" & vbLf & " (加蛋) | 1 | 0" & vbLf & "炒飯 | 1 | 120" & vbLf & " -> 不要蔥" & vbLf, doc)
        ' 420 is the head's amt (300 + 0 + 120). The phone printed is shiptel2 0988, not tel1.
        Assert.Contains(" <共3項,合計420元> 數量：3" & vbLf & "客戶：王小明" & vbLf & "手機：0988" & vbLf & "備註：少辣", doc)
    End Sub

    <Fact>
    Public Sub PrintToGo_prints_number_and_remark_lines()
        Env.Ready()
        Env.NewPrinter("KTTG")
        ' VB literals have no escapes, so the value holds a backslash and "n". The asserts expect
        ' PrintToGo to break the remark into two lines there.
        WithParam("PrintToGoRemark", "請稍候\n謝謝", Sub()
                                                   Using f As New LorraTix.frmTM88
                                                       Assert.True(f.PrintToGo("KTTG", "A00123"))
                                                   End Using
                                               End Sub)
        ' From "A00123" the ticket shows "0123", then a 32-dash rule and one remark per line.
        Assert.Contains("  號碼: 0123" & vbLf & New String("-"c, 32) & vbLf & "請稍候" & vbLf & "謝謝", Assert.Single(Env.Printed("KTTG")))
    End Sub
End Class
