Imports System.Text

''' <summary>Bills printed at checkout on every route: frmTM88 called as the point-of-sale program calls it.</summary>
<Collection("LorraTix")>
Public Class BillTests
    Implements IDisposable

    ''' <summary>
    ''' Every xxparam id these tests insert, in the constructor or in single tests, so Cleanup
    ''' removes all of them and none reaches the next test.
    ''' </summary>
    Private Shared ReadOnly Params As String() = {"PrintCheckInvHead", "InvHead0", "InvHead1", "PrintCheckInvNo", "PrintCheckSort", "CustApp", "PrintCheckBarCode", "DeductAmtCap"}

    ''' <summary>Two settled bills of table A01-1, each of three ORDERI rows (two of them the same tea),
    ''' with an invoice, a VIP and pay codes: BILL-001 paid split (X), BILL-002 by BillCard and cash.</summary>
    Public Sub New()
        Env.Ready()
        ' Cleanup runs first too, so rows left by a run that stopped before Dispose do not
        ' duplicate the inserts below.
        Cleanup()
        Env.Sql("INSERT INTO xxparam (paramid, paramvalue) VALUES ('PrintCheckInvHead','Y'),('InvHead0','TAX 12345678'),('InvHead1','BILL STORE'),('PrintCheckInvNo','Y')")
        Env.Sql("INSERT INTO xxcode (codetype, code, dscp) VALUES ('PayType','B1','BillCard'),('PayType','B2','BillCoupon')")
        Env.Sql("INSERT INTO cust (custno, custname) VALUES ('BILLVIP','Mr Bill')")
        For Each c As String In {"BILL-001", "BILL-002"}
            ' The amounts add up both ways: orderamt 300 + service 30 + tax 15 - discount 10 =
            ' checkamt 335, and cash 100 + payamt1 200 + payamt2 35 = 335.
            Env.Sql("INSERT INTO ocheck (checkno, checkdate, checkamt, service, orderamt, tax, discount, cashamt, payamt1, payamt2, paytype, custtotal, billtime, userid, vipno) " &
                    "VALUES (@p, current_date, 335, 30, 300, 15, 10, 100, 200, 35, @p1, 2, '12:30', 'U1', 'BILLVIP')", c, If(c = "BILL-001", "X", "B1"))
            Env.Sql("INSERT INTO invoice (checkno, invno) VALUES (@p, 'AB12345678')", c)
            ' The two Tea rows differ only in ordertime and listno. With PrintCheckSort they print
            ' as one line of qty 2 and amount 100.
            Env.Sql("INSERT INTO orderi (tblname, tblseq, orderpid, refcheckno, ordertime, listno, typeno, itemname, qty, price, amt) VALUES " &
                    "('A01', 1, 'A01-0001', @p, '12:00', 1, 1, 'Beef', 2, 100, 200), ('A01', 1, 'A01-0001', @p, '12:00', 2, 2, 'Tea', 1, 50, 50), ('A01', 1, 'A01-0001', @p, '12:10', 3, 2, 'Tea', 1, 50, 50)", c)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cleanup()
    End Sub

    Private Shared Sub Cleanup()
        ' CObj keeps the array as one argument, bound to @p as a text array for ANY. Passed bare,
        ' the String array would fill the ParamArray itself and become @p, @p1 and so on.
        Env.Sql("DELETE FROM xxparam WHERE paramid = ANY(@p)", CObj(Params))
        Env.Sql("DELETE FROM xxcode WHERE code IN ('B1','B2'); DELETE FROM cust WHERE custno = 'BILLVIP'; DELETE FROM ocheck WHERE checkno LIKE 'BILL%'; DELETE FROM invoice WHERE checkno LIKE 'BILL%'; DELETE FROM orderi WHERE refcheckno LIKE 'BILL%'")
        SaveSetting("AP7", "KP", "PrintCheck58mm", "")
        SaveSetting("AP7", "KP", "PrintCheckESC", "")
    End Sub

    ''' <summary>Prints a bill on a route (80, 58, ESC, 58ESC, RPSC through PrintCheckS1; LPT through
    ''' TM_LPTCheck) as the point-of-sale program does; returns every document on its printer as text.</summary>
    Private Shared Function Print(psRoute As String, psCheckNo As String, ByRef pbOK As Boolean) As List(Of String)
        ' LPT prints to port LPT1, every other route to a printer named after it, e.g. BILL58ESC.
        ' NewPrinter empties the folder, so only this print's documents come back.
        Dim sPrinter As String = If(psRoute = "LPT", "LPT1", "BILL" & psRoute)
        Env.NewPrinter(sPrinter)
        If psRoute = "RPSC" Then Env.Sql("INSERT INTO xxparam (paramid, paramvalue) VALUES ('CustApp', 'RPSC')")
        ' Routes map to the two flags: 58 sets 58mm only, ESC sets ESC only, 58ESC sets both, RPSC
        ' sets ESC plus CustApp, and 80 and LPT set neither.
        SaveSetting("AP7", "KP", "PrintCheck58mm", If(psRoute.StartsWith("58"), "Y", ""))
        SaveSetting("AP7", "KP", "PrintCheckESC", If(psRoute.EndsWith("ESC") OrElse psRoute = "RPSC", "Y", ""))
        Using f As New LorraTix.frmTM88
            pbOK = If(psRoute = "LPT", CBool(f.TM_LPTCheck(sPrinter, psCheckNo)), f.PrintCheckS1(sPrinter, psCheckNo, False))
        End Using
        Return Docs(sPrinter).ToList()
    End Function

    ''' <summary>The documents of a printer or port, raw ones decoded as the program encodes text (Encoding.Default).</summary>
    Private Shared Function Docs(psPrinter As String) As IEnumerable(Of String)
        ' Files come back sorted by name. .prn files, written raw by the printer and port calls,
        ' are decoded with Encoding.Default, and others as UTF-8.
        Return IO.Directory.GetFiles(IO.Path.Combine(Env.Spool, psPrinter)).OrderBy(Function(f) f).
            Select(Function(f) If(f.EndsWith(".prn"), Encoding.Default.GetString(IO.File.ReadAllBytes(f)), IO.File.ReadAllText(f, Encoding.UTF8)))
    End Function

    ''' <summary>Header (InvHead), items, amounts, service, tax, discount, payments with their captions, invoice number.</summary>
    Private Shared Sub AssertBill(psText As String)
        ' Each entry is a regular expression matched anywhere in the text, so \W* and \D+ absorb
        ' whatever padding a route puts between a caption and its amount.
        For Each s As String In {"TAX 12345678", "BILL STORE", "Beef\D+2\D.*200", "消費額\W*300元", "服務費\W*30元", "代小加計\W*15元", "折扣\w?\W*-10元", "\W335元",
                                 "現金:100 BillCard:200 BillCoupon:35 \)", "發票號碼: AB12345678"}
            Assert.Matches(s, psText)
        Next
    End Sub

    <Theory>
    <InlineData("80")>
    <InlineData("ESC")>
    <InlineData("58ESC")>
    <InlineData("RPSC")>
    <InlineData("LPT")>
    Public Sub Bill_prints_on_its_route_with_a_cut_for_ESCPOS(psRoute As String)
        Dim ok As Boolean
        ' Single requires each route to print the bill as exactly one document.
        Dim s As String = Print(psRoute, "BILL-001", ok).Single()
        Assert.True(ok)
        AssertBill(s)
        ' GS V is the ESC/POS paper cut, with mode byte 0, 1 or B. It must come after the indented
        ' payment line, and the 80 route is not expected to cut.
        If psRoute <> "80" Then Assert.Matches("(?s)\n  \(現金:100 .*" & ChrW(29) & "V[\x00\x01B]", s)
    End Sub

    <Fact>
    Public Sub PrintCheckS1_58mm_prints_the_VSPrinter_bill_and_the_barcode_as_its_own_job()
        Env.Sql("INSERT INTO xxparam (paramid, paramvalue) VALUES ('PrintCheckBarCode','IFG:12345')")
        Dim ok As Boolean
        Dim p = Print("58", "BILL-001", ok)
        Assert.True(ok)
        Assert.Equal(2, p.Count)
        ' With a barcode parameter the 58 route prints the barcode as the first job. GS k with m 4
        ' is an ESC/POS CODE39 barcode whose data ends at a NUL byte.
        Assert.Contains(ChrW(29) & "k" & ChrW(4) & "A+12345000010000335" & ChrW(0), p(0))
        AssertBill(p(1))
    End Sub

    <Fact>
    Public Sub Kiosk_bills_and_refund_note_print_on_the_COM_port()
        Env.NewPrinter("COM1")
        Using f As New LorraTix.frmTM88
            ' Each call opens and closes COM1 and so leaves its own document: two bills, then the
            ' refund note.
            Assert.True(f.PrintCheck_K650("BILL-001", "", "COM1"))
            Assert.True(f.AVM_PrintCheck("BILL-002", "", "COM1"))
            f.AVM_RefundNote(120, "Refund please", "COM1")
        End Using
        Dim p = Docs("COM1").ToList()
        Assert.Equal(3, p.Count)
        For Each s As String In {"TAX 12345678", "BILL STORE", "[帳單]A01-1", "Beef x", "Tea x", "-10", "總計:335", ChrW(29) & "V"}
            Assert.Contains(s, p(0))
            Assert.Contains(s, p(1))
        Next
        Assert.Contains("AB12345678", p(1))
        Assert.Contains("Refund please", p(2))
        ' The refund barcode's data is four digits followed by the amount 120 passed above.
        Assert.Matches(ChrW(29) & "k" & ChrW(4) & "\d{4}120" & ChrW(0), p(2))
    End Sub

    <Theory>
    <InlineData("80")>
    <InlineData("58")>
    <InlineData("ESC")>
    <InlineData("58ESC")>
    <InlineData("RPSC")>
    <InlineData("LPT")>
    Public Sub PrintCheckSort_Y_merges_the_same_item_into_one_line(psRoute As String)
        Env.Sql("INSERT INTO xxparam (paramid, paramvalue) VALUES ('PrintCheckSort','Y')")
        ' Passing Nothing for pbOK discards the result. Lines are split at LF and the one merged
        ' Tea line must show qty 2 and end with amount 100.
        Dim tea = Print(psRoute, "BILL-001", Nothing).Single().Split(ChrW(10)).Where(Function(l) l.Contains("Tea")).ToList()
        Assert.Single(tea)
        Assert.Matches("Tea\D+2\D.*100\s*$", tea(0))
    End Sub

    <Theory>
    <InlineData("80")>
    <InlineData("58")>
    <InlineData("ESC")>
    <InlineData("58ESC")>
    <InlineData("RPSC")>
    <InlineData("LPT")>
    Public Sub Pay_type_and_deduction_captions_come_from_XXCODE_and_XXPARAM(psRoute As String)
        ' Only BILL-002 gets deductamt 50, and DeductAmtCap supplies the caption Coins printed
        ' beside it.
        Env.Sql("UPDATE ocheck SET deductamt = 50 WHERE checkno = 'BILL-002'; INSERT INTO xxparam (paramid, paramvalue) VALUES ('DeductAmtCap', 'Coins')")
        Dim s As String = Print(psRoute, "BILL-002", Nothing).Single()
        Assert.Contains("BILL-002 (BillCard+現金)", s)
        Assert.Matches("Coins\W*-?50元", s)
    End Sub

    <Fact>
    Public Sub A_check_not_in_OCHECK_prints_nothing_and_returns_False()
        Env.NewPrinter("COM1")
        For Each r As String In {"80", "58", "ESC", "58ESC", "RPSC", "LPT"}
            Dim ok As Boolean = True
            ' No run of three word characters or hyphens may appear. A document with a check
            ' number, item or header fails, while an empty document or none at all passes.
            Assert.All(Print(r, "BILL-404", ok), Sub(d) Assert.DoesNotMatch("[\w-]{3}", d))
            Assert.False(ok, r)
        Next
        Using f As New LorraTix.frmTM88
            Assert.False(f.PrintCheck_K650("BILL-404", "", "COM1"))
            Assert.False(f.AVM_PrintCheck("BILL-404", "", "COM1"))
        End Using
        Assert.All(Docs("COM1"), Sub(d) Assert.DoesNotMatch("[\w-]{3}", d))
    End Sub
End Class
