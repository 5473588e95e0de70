Imports System.Reflection
Imports System.Text

''' <summary>
''' Order, pre-order and table QR slips as the started program prints them from the server's
''' messages (Program.PrintMessage), on the printers the saved settings (AP7/KP) name.
''' </summary>
<Collection("LorraTix")>
Public Class OrderSlipTests
    Implements IDisposable
    ''' <summary>
    ''' This one capture printer serves as OrderPrinter for every test and as CPrinter for
    ''' pre-orders.
    ''' </summary>
    Private Const PRN As String = "OSLIP"
    ''' <summary>
    ''' Every xxparam id that Slip writes is kept here so that Dispose can delete them all.
    ''' </summary>
    Private ReadOnly mParams As New List(Of String)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with a fresh capture and
    ''' OrderPrinter set to PRN.
    ''' </summary>
    Public Sub New()
        Env.Ready()
        Env.NewPrinter(PRN)
        SaveSetting("AP7", "KP", "OrderPrinter", PRN)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The four settings any test may change are set back to "", so the next test's Route or
        ' constructor starts from defaults.
        For Each k As String In {"OrderPrinter", "PrintOrder58mm", "PrintOrderESC", "CPrinter"}
            SaveSetting("AP7", "KP", k, "")
        Next
        ' CObj passes the array as one parameter for ANY(@p) instead of spreading it over the
        ' ParamArray. The delete must come before Slip() so the new form reads no test parameters.
        Env.Sql("DELETE FROM xxparam WHERE paramid = ANY(@p)", CObj(mParams.ToArray()))
        Slip()     ' the program's print form back on the default settings
    End Sub

    ''' <summary>An open order of table OS1: round 12:00:00 with two items, round 12:05:00 with one.</summary>
    Private Shared Sub NewOrder()
        ' tblname OS1 with tblseq 3 prints as "OS1-3" on the slips.
        Const psPID As String = "OS1-3"
        Env.Sql("DELETE FROM orderh WHERE orderpid = @p; DELETE FROM orderi WHERE orderpid = @p", psPID)
        Env.Sql("INSERT INTO orderh (orderpid, tblname, tblno, tblseq, areano, custtotal, orderdate, userid, servid) VALUES (@p, 'OS1', '1', 3, 1, 2, current_date, 'U1', 'PC7')", psPID)
        ' The 12:00:00 round has 300 + 40 and the 12:05:00 round 30, making 370 for the whole
        ' order. Only Green Tea is type NS.
        Env.Sql("INSERT INTO orderi (orderpid, orderdate, ordertime, orderuserid, listno, itemname, itemtype, qty, price, amt) VALUES " &
                "(@p, current_date, '12:00:00', 'U1', 1, 'Beef Noodle', 'S1', 2, 150, 300), (@p, current_date, '12:00:00', 'U1', 2, 'Green Tea', 'NS', 1, 40, 40)," &
                "(@p, current_date, '12:05:00', 'U1', 3, 'Dumplings', 'S1', 3, 10, 30)", psPID)
    End Sub

    ''' <summary>The xxPARAM settings (id, value, …) and a new print form in the program, which reads them.</summary>
    Private Sub Slip(ParamArray psParams() As String)
        ' psParams must be id, value pairs. Each pair is deleted then inserted, so repeating an id
        ' replaces its value.
        For i As Integer = 0 To psParams.Length - 1 Step 2
            Env.Sql("DELETE FROM xxparam WHERE paramid = @p; INSERT INTO xxparam (paramid, paramvalue) VALUES (@p, @p1)", psParams(i), psParams(i + 1))
            mParams.Add(psParams(i))
        Next
        ' The private static mSlip is replaced by reflection. Settings written after this line are
        ' not seen until the next Slip.
        GetType(LorraTix.Program).GetField("mSlip", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, New LorraTix.frmTM88)
    End Sub

    ''' <summary>The documents on the printer once the started server has printed one (10 s at most).</summary>
    Private Shared Function Landed() As List(Of String)
        ' Polling runs 50 times 200 ms, so at most 10 s. An empty list is returned on timeout, and
        ' callers' Single() then fails.
        For i As Integer = 1 To 50
            If Env.Printed(PRN).Count > 0 Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Return Env.Printed(PRN)
    End Function

    ''' <summary>The operating day's next order-slip number (xxNO "O"), Nothing before its first slip.</summary>
    Private Shared Function NextSlipNo() As Object
        ' The row is keyed by gOPDate as yyyyMMdd (2030-01-02 gives "20300102").
        Return Env.Sql("SELECT nonext FROM xxno WHERE nocode = 'O' AND noby = @p", Format(CDate(LorraTix.gOPDate), "yyyyMMdd"))
    End Function

    ''' <summary>
    ''' "" leaves the 58mm or ESC flag off. The five route cases at 360 cover the combinations.
    ''' </summary>
    Private Shared Sub Route(psPrinter As String, ps58mm As String, psESC As String)
        SaveSetting("AP7", "KP", "OrderPrinter", psPrinter)
        SaveSetting("AP7", "KP", "PrintOrder58mm", ps58mm)
        SaveSetting("AP7", "KP", "PrintOrderESC", psESC)
    End Sub

    <Theory>
    <InlineData(PRN, "", "", "桌次: OS1-3", "Beef Noodle | 2 | 300", "總金額: | 403元")>
    <InlineData(PRN, "Y", "", "桌次: OS1-3", "Beef Noodle | 2 | 300", "總金額: | 403元")>
    <InlineData(PRN, "", "Y", "點單> OS1 - 3", " Beef Noodle x 2                   300", "合計: 403元")>
    <InlineData("COM7", "", "Y", "點單> OS1 - 3", " Beef Noodle x 2                   300", "合計: 403元")>
    <InlineData(PRN, "Y", "Y", "點單>OS1-3", " Beef Noodle x 2           300", "")>
    Public Sub Order_slip_prints_the_round_on_the_route_the_settings_choose(psPrinter As String, ps58mm As String, psESC As String, psHead As String, psLine As String, psTotal As String)
        NewOrder()
        Env.NewPrinter(psPrinter)
        Route(psPrinter, ps58mm, psESC)
        Slip("PrintOrderTotal", "Y", "PrintOrderSVC", "Y", "CalcService", "Y")
        ' "ORDER:pid,time" prints only that round's rows, so Dumplings at 12:05 is absent.
        LorraTix.Program.PrintMessage("ORDER:OS1-3,12:00:00")
        Dim s As String = Env.Printed(psPrinter).Single()
        Assert.Contains(psHead, s)
        Assert.Contains(psLine, s)
        Assert.Contains("Green Tea", s)
        Assert.DoesNotContain("Dumplings", s)
        Assert.Contains(psTotal, s)     ' the whole order (370) and 10% service on what is not NS (33)
    End Sub

    <Fact>
    Public Sub Order_list_sent_to_the_started_server_reprints_every_round_on_one_slip()
        NewOrder()
        Dim o As Object = NextSlipNo()
        ' Replies are "TEST", the command, then eight status digits. ORDLST prints every round of
        ' table OS1 on one slip, asynchronously, so Landed waits.
        Assert.Equal("TESTORDLST00000000", Env.Send("ORDLST", "OS1"))
        Dim s As String = Landed().Single()
        Assert.Contains("OS1-3 補印明細", s)
        Assert.Contains("Green Tea | 1 | 40", s)
        Assert.Contains("Dumplings | 3 | 30", s)
        Assert.Equal(o, NextSlipNo())    ' no slip number drawn
    End Sub

    <Fact>
    Public Sub Pre_order_prints_its_head_and_lines()
        Env.Sql("DELETE FROM po_h WHERE orderno = 'OSPO1'; DELETE FROM po_i WHERE orderno = 'OSPO1'")
        Env.Sql("INSERT INTO po_h (orderno, orderdate, shipdate, shiptime, custname, tel1, amt, payedamt) VALUES ('OSPO1', current_date, current_date, '18:30', 'Mr Lin', '0912', 520, 100)")
        Env.Sql("INSERT INTO po_i (orderno, listno, itemname, price, qty, amt, remark) VALUES ('OSPO1', 1, 'Roast Duck', 480, 1, 480, 'half'), ('OSPO1', 2, 'Rice', 20, 2, 40, '')")
        ' Pre-order slips go to CPrinter, so it is pointed at the same capture.
        SaveSetting("AP7", "KP", "CPrinter", PRN)
        Slip()
        LorraTix.Program.PrintMessage("PO_NO:OSPO1")
        Dim s As String = Env.Printed(PRN).First()
        Assert.Contains("訂單編號:OSPO1", s)
        Assert.Contains("客戶姓名:Mr Lin", s)
        Assert.Contains("金額:520", s)
        ' A line prints name | price | qty | remark. An empty remark leaves a trailing "| " (405).
        Assert.Contains("Roast Duck | 480 | 1 | half", s)
        Assert.Contains("Rice | 20 | 2 | ", s)
    End Sub

    <Fact>
    Public Sub Table_opening_prints_the_qr_code_of_the_ordering_url()
        Slip("MPOUrl", "HTTP://mpo.example/index.html")
        ' After OPNTBL come the table name, a comma and the passcode, which 414 expects as the
        ' tblid and PassCode query values.
        LorraTix.Program.PrintMessage("OPNTBLOS1,4321")
        ' Latin-1 maps each byte to one character, so UTF-8 text and binary QR commands can be
        ' searched in one string.
        Dim latin As Encoding = Encoding.GetEncoding(28591)
        Dim s As String = latin.GetString(File.ReadAllBytes(Directory.GetFiles(Path.Combine(Env.Spool, PRN)).Single()))
        Dim sUrl As String = "http://mpo.example/index.html?tblid=OS1&PassCode=4321"
        Assert.Contains(latin.GetString(Encoding.UTF8.GetBytes("桌號: OS1")), s)
        ' GS ( k pL pH 49 80 48 data stores the QR data, GS ( k 3 0 49 81 48 prints it
        Assert.Contains(latin.GetString({29, 40, 107, CByte(sUrl.Length + 3), 0, 49, 80, 48}) & sUrl & latin.GetString({29, 40, 107, 3, 0, 49, 81, 48}), s)
    End Sub

    ''' <summary>Slips are numbered per operating day (xxNO "O" by yyyyMMdd); HideTimeMark Y prints the last two digits.</summary>
    <Theory>
    <InlineData("", "", "點單號 - O")>
    <InlineData("", "Y", "點單> OS1 ON")>
    <InlineData("Y", "Y", "點單> OS1 ON")>
    Public Sub Order_slips_number_by_the_operating_day_also_after_a_reprint(ps58mm As String, psESC As String, psMark As String)
        NewOrder()
        Route(PRN, ps58mm, psESC)
        Slip("HideTimeMark", "Y")
        ' n is the next number, or 1 when the day has no xxno row yet.
        Dim n As Integer = CInt(If(NextSlipNo(), 1))
        LorraTix.Program.PrintMessage("ORDER:OS1-3,12:00:00")
        ' An empty time after the comma reprints ("補印") without drawing a number, so the third
        ' slip gets n + 1 and the next number is n + 2.
        LorraTix.Program.PrintMessage("ORDER:OS1-3,")
        LorraTix.Program.PrintMessage("ORDER:OS1-3,12:05:00")
        Dim l As List(Of String) = Env.Printed(PRN)
        Assert.Equal(3, l.Count)
        ' Format plus Substring keeps the last two digits (n = 7 gives "0007", then "07").
        Assert.Contains(psMark & Format(n, "0000").Substring(2), l(0))
        Assert.Contains("補印", l(1))
        Assert.Contains(psMark & Format(n + 1, "0000").Substring(2), l(2))
        Assert.Equal(n + 2, CInt(NextSlipNo()))
    End Sub

    ''' <summary>Sorted, the round's like lines are merged; ItemName is named by its table in the join.</summary>
    <Theory>
    <InlineData("Y", "", "人員:U1")>
    <InlineData("", "Y", "人員: U1")>
    <InlineData("Y", "Y", "")>
    Public Sub Sorted_order_slip_prints_the_rounds_items(ps58mm As String, psESC As String, psStaff As String)
        NewOrder()
        Route(PRN, ps58mm, psESC)
        Slip("PrintOrderSort", "Y")
        LorraTix.Program.PrintMessage("ORDER:OS1-3,12:00:00")
        Dim s As String = Env.Printed(PRN).Single()
        Assert.Contains("Beef Noodle", s)
        Assert.Contains("Green Tea", s)
        ' The staff line differs by route ("人員:U1" on 58mm, "人員: U1" on ESC). With both flags no
        ' staff text is required.
        Assert.Contains(psStaff, s)
    End Sub

    ''' <summary>Listing every round charges the service rate on the printed rows that are not NS.</summary>

    <Theory>
    <InlineData("", "", "服務費: | 17元")>
    <InlineData("Y", "", "服務費: | 17元")>
    <InlineData("", "Y", "服務費: 17元")>
    Public Sub Order_list_charges_the_service_rate(ps58mm As String, psESC As String, psService As String)
        NewOrder()
        Route(PRN, ps58mm, psESC)
        ' PrintOrderListAll makes the 12:05 message list the 12:00 round too, hence Beef Noodle at
        ' 469.
        Slip("PrintOrderTotal", "Y", "PrintOrderSVC", "Y", "PrintOrderListAll", "Y", "Servicerate", "5%")
        LorraTix.Program.PrintMessage("ORDER:OS1-3,12:05:00")
        Dim s As String = Env.Printed(PRN).Single()
        Assert.Contains("Beef Noodle", s)
        Assert.Contains(psService, s)    ' (370 - 40) * 5% = 16.5
    End Sub

    <Fact>
    Public Sub Pre_order_sent_to_the_started_server_lands_as_a_slip()
        SaveSetting("AP7", "KP", "CPrinter", PRN)
        ' Fields are tab-separated and each item starts after ";". Deposit 0 is the head's last
        ' field.
        Dim T As String = vbTab
        Dim r As String = Env.Send("PORDER", "ADD" & T & "OSPO2" & T & "MPO" & T & "Mr Wu" & T & "0912" & T & T & T & T & "2026/12/20" & T & "12:00" & T & "0" & T &
                                   ";1" & T & "Roast Duck" & T & T & "480" & T & "1" & T & "480" & New String(vbTab(0), 8) &
                                   ";1" & T & "Rice" & T & T & "20" & T & "2" & T & "40" & New String(vbTab(0), 8))
        ' The reply carries the order number after its 18-character prefix.
        Assert.Equal("TESTPORDER00000000OSPO2", r)
        Dim s As String = Landed().First()
        ' Cleanup runs before the asserts, so the rows are removed even when one fails.
        Env.Sql("DELETE FROM po_h WHERE orderno = 'OSPO2'; DELETE FROM po_i WHERE orderno = 'OSPO2'")
        Assert.Contains("訂單編號:OSPO2", s)
        Assert.Contains("Roast Duck | 480 | 1", s)
        Assert.Contains("Rice | 20 | 2", s)
    End Sub

    <Fact>
    Public Sub Order_sent_to_the_started_server_lands_as_a_slip()
        Env.Sql("DELETE FROM orderi WHERE tblname = 'OS9'; DELETE FROM orderh WHERE tblname = 'OS9'; DELETE FROM tblinfo WHERE tblname = 'OS9'")
        Env.Sql("INSERT INTO tblinfo (tblname, areano, tblno) VALUES ('OS9', 1, '9')")
        Route(PRN, "", "")
        ' The item template's {0}, {1} and {2} are the name, price and amount. Every item has qty
        ' "2" and kptype "K1".
        Dim sItem As String = String.Join(vbTab, {"", "1", "{0}", "S1", "{1}", "2", "{2}", "1", "", "", "", "", "", "", "K1"})
        ' The head names table OS9 with custtotal 2, and its 380 is 300 + 80.
        Dim r As String = Env.Send("ORDERB", String.Join(vbTab, {"", "", "OS9", "2", "380", "U1", "POS1"}) & ";" &
                                   String.Format(sItem, "Beef Noodle", 150, 300) & ";" & String.Format(sItem, "Green Tea", 40, 80))
        Assert.StartsWith("TESTORDERB00000000", r)
        Dim s As String = Landed().Single()
        ' Only the prefix is checked, since the table's sequence after "-" is assigned by the
        ' program.
        Assert.Contains("桌次: OS9-", s)
        Assert.Contains("Beef Noodle | 2 | 300", s)
        Assert.Contains("Green Tea | 2 | 80", s)
    End Sub
End Class
