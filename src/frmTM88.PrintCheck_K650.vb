' Prints a bill and a refund slip on a receipt printer that takes ESC/POS commands over a serial
' port. Both routines open the port at 9600 baud, reset the printer with ESC @, send text and
' control codes through PortPut, cut the paper with GS V, and then reach a shared exit label that
' closes the port, including after an error has gone to ErrorProc. PrintCheck_K650 reads the check
' header from OCHECK and its item rows from ORDERI, and uses ORDERH only to find the table name
' and sequence when there are no item rows. AVM_RefundNote prints a fixed-layout slip that ends in
' a CODE39 barcode. Option Compare Text makes every string comparison here case-insensitive, so
' "y" matches "Y" and "s1" matches "S1".
Option Compare Text

Imports ADODB
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The result starts as False and becomes True only after the cut command is sent. A port that
    ''' fails to open, a check number missing from OCHECK, or any runtime error therefore all return
    ''' False.
    ''' </summary>
    Public Function PrintCheck_K650(ByVal pvCheckNo As String, ByVal pvChangeMsg As String, Optional ByVal psComPort As String = "COM2", Optional ByVal psAVMErrorMsg As String = "") As Object
        On Error GoTo L7
        Dim RS As FitsRS, RSI As FitsRS, RSH As FitsRS
        Dim SQL As String = "", KPName As String, OrderPID As String, s As String, GList As String = "", vWXOrderNo As String = ""
        Dim COMMPort As String, OpenOK As Boolean, hPort As IntPtr = IntPtr.Zero
        Dim TStr As String, QtyTotal As Integer, ItemRec As Integer, NTAmt As Integer, BTypeRec As String, PayType As String, vSxSDate As String
        Dim ListQty As Integer, ListAmt As Integer, CheckNo As String, CheckAmt As Integer
        Dim ItemName As String, ItemType As String, PriceCap As String, Price As String, TypeNo As String, Qty As Integer
        Dim Amt As Integer, Tax As String, FreeServ As String, ListNo As String, RefKPType As String, KMPrinter As String = ""
        Dim Service As String, TotalQty As Integer, CustNo As String, CashAmt As Integer, PayAmt1 As Integer, PayAmt2 As Integer, PayAmt3 As Integer, PayAmt4 As Integer, OrderAmt As Integer
        Dim BillTime As String, CheckDate As String, ItemCount As String, Discount As Decimal, ServID As String, UserID As String
        Dim ISA As Integer, BTypeA As String, PayTypeA As String, ListQtyA As Integer, ListAmtA As Integer, DeductAmt As Integer
        Dim Remark As String, CustTotal As String, Msg As String, [CType] As String, VIPNo As String, AddPrice As Integer
        Dim InvHead0 As String, InvHead1 As String, InvHead2 As String, InvHead3 As String, InvSuffix As String
        Dim ServType As String, TblName As String, TblSeq As String, ConfStr As String, ItemRemark As String

        PrintCheck_K650 = False

        PrintCheck_K650 = False
        VIPNo = ""
        OpenOK = False

        COMMPort = psComPort
        ' Only the 9600 baud argument has a meaning that is clear here. On failure a message is
        ' shown and control jumps to L6, which calls PortClose with hPort still IntPtr.Zero while
        ' errors are ignored.
        If Not PortOpen(COMMPort, hPort, 9600, 0, 1000, 8) Then
            SQL = _T("無法開啟出單機連接埠", "") & ":" & COMMPort
            frmMsg.ShowMsg(SQL, "", False)
            GoTo L6
        End If

        ' ESC @ resets the printer's mode settings to their defaults. DoEvents lets pending UI
        ' messages run between writes.
        GList = Chr(&H1B) & "@"
        Call PortPut(hPort, GList)

        Call DoEvents()
        GList = Chr(&H1B) & "@"
        Call PortPut(hPort, GList)
        Call DoEvents()
        GList = Chr(&H1B) & Chr(&H61) & Chr(0)    ''置左
        Call PortPut(hPort, GList)

        vSQL = "SELECT *"
        vSQL = vSQL & " From OCHECK"
        ' vSQL is not declared in this method, so it is a class member that other code in the
        ' class can also change.
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " ORDER BY CheckNo"

        RS = FitsDB.goFC.Execute(vSQL, 0)
        ' Nothing is printed unless the check exists. If it does not, the printer has already been
        ' reset but the paper is not cut.
        If Not RS.EOF() Then
            CheckDate = RS("CheckDate") & ""
            ' Appending "" turns a database Null into an empty string, and Val("") gives 0, so
            ' empty numeric columns read as 0.
            CheckAmt = Val(RS("CheckAmt") & "")
            BillTime = RS("BillTime") & ""
            Service = Val(RS("Service") & "")

            OrderAmt = Val(RS("OrderAmt") & "")
            Tax = Val(RS("Tax") & "")
            Discount = ValFS(RS("Discount") & "")
            DeductAmt = Val(RS("DeductAmt") & "")
            ServID = RS("ServID") & ""
            UserID = RS("UserID") & ""
            Remark = RS("Remark") & ""
            CustTotal = RS("CustTotal") & ""
            CustNo = RS("CustNO") & ""
            CashAmt = Val(RS("CashAmt") & "")
            PayAmt1 = Val(RS("PayAmt1") & "")
            PayAmt2 = Val(RS("PayAmt2") & "")
            PayAmt3 = Val(RS("PayAmt3") & "")
            PayAmt4 = Val(RS("PayAmt4") & "")

            VIPNo = RS("VIPNo") & ""
            TotalQty = 0
            PayType = RS("PayType") & ""

            BTypeRec = ""
            ItemCount = ""
            ListNo = ""
            TblName = ""
            vSxSDate = ""
            TblSeq = ""

            vSQL = "SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"

            ' RSI is left on its first row after the table fields are read. This lets the item
            ' loop below start from the first item.
            RSI = FitsDB.goFC.Execute(vSQL, 0)
            If Not RSI.EOF() Then
                OrderPID = RSI("OrderPID") & ""
                TblName = RSI("TblName") & ""
                TblSeq = RSI("TblSeq") & ""
            Else
                vSQL = "SELECT *"
                vSQL = vSQL & " FROM ORDERH h "
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
                vSQL = vSQL & " order by OrderPID "

                RSH = FitsDB.goFC.Execute(vSQL, 0)
                If Not RSH.EOF() Then
                    OrderPID = RSH("OrderPID") & ""
                    TblName = RSH("TblName") & ""
                    TblSeq = RSH("TblSeq") & ""
                End If
            End If

            ''帳單抬頭
            CheckNo = pvCheckNo

            ' ESC ! 0x30 doubles the height and width of single-byte text. FS ! 0x0C does the same
            ' for multi-byte characters.
            GList = Chr(&H1B) & Chr(&H21) & Chr(&H30)   ''字型設定 倍高+倍寬
            Call PortPut(hPort, GList)
            GList = Chr(&H1C) & Chr(&H21) & Chr(&HC)
            Call PortPut(hPort, GList)
            GList = Chr(&H1B) & Chr(&H61) & Chr(&H0)    ''置左
            Call PortPut(hPort, GList)

            ' The title joins the table name and sequence. For example, TblName "A5" and TblSeq
            ' "2" print as "[帳單]A5-2".
            GList = "[" & _T("帳單", "") & "]" & TblName & "-" & TblSeq & vbCrLf
            Call PortPut(hPort, GList)

            GList = Chr(&H1B) & Chr(&H64) & Chr(&H1) ''走紙1
            Call PortPut(hPort, GList)

            GList = Chr(&H1B) & Chr(&H21) & Chr(&H0)   ''先回復正常
            Call PortPut(hPort, GList)
            GList = Chr(&H1C) & Chr(&H21) & Chr(&H0)   ''先回復正常
            Call PortPut(hPort, GList)
            GList = Chr(&H1B) & Chr(&H61) & Chr(&H0)    ''置左
            Call PortPut(hPort, GList)

            InvHead0 = ""
            InvHead1 = ""
            InvHead2 = ""
            InvHead3 = ""
            InvSuffix = ""
            s = msPrintCheckInvHead
            ' The invoice header block prints only when this setting is "Y"; with Option Compare
            ' Text, "y" also matches.
            If s = "Y" Then
                ' Each header line is upper-cased only when GetParamValue returns True.
                If FitsDB.goFC.GetParamValue("InvHead0", InvHead0) Then
                    InvHead0 = UCase(InvHead0)
                End If
                If FitsDB.goFC.GetParamValue("InvHead1", InvHead1) Then
                    InvHead1 = UCase(InvHead1)
                End If
                If FitsDB.goFC.GetParamValue("InvHead2", InvHead2) Then
                    InvHead2 = UCase(InvHead2)
                End If

                If FitsDB.goFC.GetParamValue("InvHead3", InvHead3) Then
                    InvHead3 = UCase(InvHead3)
                End If

                GList = Chr(&H1B) & Chr(&H61) & Chr(1)   ''置中
                Call PortPut(hPort, GList)
                ' InvHead0 is always sent, so an empty value still prints a blank centered line.
                GList = InvHead0 & vbCrLf
                Call PortPut(hPort, GList)
                If InvHead1 <> "" Then
                    GList = InvHead1 & vbCrLf
                    Call PortPut(hPort, GList)
                End If
                If InvHead2 <> "" Then
                    GList = InvHead2 & vbCrLf
                    Call PortPut(hPort, GList)
                End If

                ' InvHead3 prints only as a follow-on line. If InvHead1 and InvHead2 are both
                ' empty, it is dropped even when set.
                If InvHead1 & InvHead2 = "" Then InvHead3 = ""

                If InvHead3 <> "" Then
                    GList = InvHead3 & vbCrLf
                    Call PortPut(hPort, GList)
                End If
                GList = Chr(&H1B) & Chr(&H61) & Chr(0)   ''置左
                Call PortPut(hPort, GList)
            End If

            ' ESC 3 n sets the line spacing to n dots, and "#" supplies n as character code 35.
            GList = Chr(&H1B) & Chr(&H33) & "#"
            Call PortPut(hPort, GList)

            GList = _T("單號", "") & ": " & CheckNo & " "
            Call PortPut(hPort, GList & vbCrLf)
            GList = _T("機台", "") & ": " & gPOSID & vbCrLf
            Call PortPut(hPort, GList)
            ' The date comes from gOPDate, while the clock time comes from Now, so the two parts
            ' can come from different sources.
            GList = _T("時間", "") & ": " & gOPDate & "  " & Format(Now(), "HH:mm")
            GList = GList & vbCrLf
            Call PortPut(hPort, GList)

            GList = "------------------------------"
            Call PortPut(hPort, GList & vbCrLf)
            GList = " " & _T("品名", "") & " x " & _T("數量", "") & "            " & _T("金額", "")
            Call PortPut(hPort, GList & vbCrLf)
            GList = "------------------------------"
            Call PortPut(hPort, GList & vbCrLf)


            ' This registry setting under AP7/KP turns on double-height text for the item rows
            ' only. The fonts are reset after the loop.
            KMPrinter = GetSetting("AP7", "KP", "EscP_DH")
            If KMPrinter = "Y" Then
                GList = Chr(&H1B) & Chr(&H21) & Chr(16)
                Call PortPut(hPort, GList)
                GList = Chr(&H1C) & Chr(&H21) & Chr(8)   ''文字列印 倍高
                Call PortPut(hPort, GList)
            End If

            ListQty = 0
            ListAmt = 0
            AddPrice = 0
            Do Until RSI.EOF()
                ItemName = RSI("ItemName") & ""
                ItemType = RSI("ItemType") & ""
                PriceCap = RSI("PriceCap") & ""
                Price = Val(RSI("Price") & "")
                TypeNo = Val(RSI("TypeNo") & "")
                Qty = Val(RSI("Qty") & "")
                Amt = Val(RSI("Amt") & "")
                OrderPID = RSI("OrderPID") & ""
                RefKPType = RSI("RefKPType") & ""
                ServType = RSI("ServType") & ""
                ItemRemark = RSI("Remark") & ""

                ''帳單不印低消和下光餐
                If RightFS(ItemName, 2) = ".." And Price = 0 Then
                    GoTo L21
                End If

                ItemCount = ItemName

                ' S2, S3 and SX items are indented as sub-items. A1, T1, AN and TN items are
                ' wrapped in parentheses and left out of ListQty. NT items also add their amount
                ' to AddPrice.
                Select Case ItemType
                    Case "S1", "SN"
                        ListQty = ListQty + Qty
                    Case "S2", "S3", "SX"
                        ItemCount = " -" & ItemCount
                        ListQty = ListQty + Qty
                    Case "A1", "T1", "AN", "TN"
                        ItemCount = " (" & ItemCount & ")"
                    Case "NT"
                        AddPrice = AddPrice + Amt
                        ListQty = ListQty + Qty
                    Case Else
                        ListQty = ListQty + Qty
                End Select

                ConfStr = ""
                If PriceCap = "" Then
                    ConfStr = ConfStr & ItemCount
                Else
                    ConfStr = ConfStr & ItemCount & "-" & PriceCap
                End If

                ConfStr = ConfStr & " x " & Qty
                ' If LenB of the text is 22 or less, the text and amount share one row: the text
                ' is fitted to 22 columns, then a space, then the amount right-aligned in 5, for
                ' 28 columns in all. Longer text gets its own line, and the amount goes on the
                ' next line in the same column.
                If LenB(ConfStr) <= 22 Then
                    GList = FixLenLeft(ConfStr, 22)
                    GList = GList & " " & FixLenRight(Amt, 5)
                    Call PortPut(hPort, GList & vbCrLf)
                Else
                    GList = ConfStr
                    Call PortPut(hPort, GList & vbCrLf)
                    GList = Space(22) & " " & FixLenRight(Amt, 5)
                    Call PortPut(hPort, GList & vbCrLf)
                End If

                ' An item's remark prints on its own line with a "  **" prefix, under the item's
                ' amount.
                If ItemRemark <> "" Then
                    ConfStr = "  **" & ItemRemark
                    GList = ConfStr
                    Call PortPut(hPort, GList & vbCrLf)
                End If
L21:
                Call RSI.MoveNext()
            Loop
            ' The reset is needed so that the EscP_DH double height does not carry into the footer
            ' lines.
            GList = Chr(&H1B) & Chr(&H21) & Chr(&H0)
            Call PortPut(hPort, GList)
            GList = Chr(&H1C) & Chr(&H21) & Chr(&H0)
            Call PortPut(hPort, GList)


            GList = "------------------------------"
            Call PortPut(hPort, GList & vbCrLf)
            ' ListQty counts only the item lines that were not skipped and were not A1/T1/AN/TN
            ' types.
            GList = "  <" & _T("計", "") & ": " & ListQty & _T("份", "") & ">"
            Call PortPut(hPort, GList & vbCrLf)

            ' The discount prints as a negative amount right-aligned in 8 columns. When a check
            ' remark exists, it follows in angle brackets.
            If Discount <> 0 Then
                If Remark = "" Then
                    Msg = FixLenRight("-" & FormatFS(Discount, gAmtFmt), 8) & _T("元", "") & " "
                Else
                    Msg = FixLenRight("-" & FormatFS(Discount, gAmtFmt), 8) & _T("元", "") & _
                    "  <" & Remark & ">"
                End If
                Msg = "折扣額: " & Msg
                Call PortPut(hPort, Msg & vbCrLf)
            End If

            Call PortPut(hPort, "" & vbCrLf)

            GList = Chr(&H1B) & Chr(&H21) & Chr(&H30)   ''字型設定 倍高+倍寬
            Call PortPut(hPort, GList)
            GList = Chr(&H1C) & Chr(&H21) & Chr(&HC)   ''字型設定 倍高+倍寬
            Call PortPut(hPort, GList)

            ' The total is OCHECK's CheckAmt, not a sum of the printed rows, so it can differ from
            ' the listed amounts.
            GList = _T("總計", "") & ":" & FormatFS(CheckAmt, gAmtFmt) & _T("元", "")
            Call PortPut(hPort, GList & vbCrLf)
            GList = Chr(&H1B) & Chr(&H21) & Chr(&H0)
            Call PortPut(hPort, GList)
            GList = Chr(&H1C) & Chr(&H21) & Chr(&H0)
            Call PortPut(hPort, GList)

            Call PortPut(hPort, "" & vbCrLf)
            ' The change message prints in brackets only when the caller supplies one.
            If pvChangeMsg <> "" Then
                GList = "[" & pvChangeMsg & "]"
                Call PortPut(hPort, GList & vbCrLf)
            End If

            Call PortPut(hPort, "" & vbCrLf)
            ' A non-empty psAVMErrorMsg is framed between two asterisk rules so it stands out on
            ' the slip.
            If psAVMErrorMsg <> "" Then
                Call PortPut(hPort, "" & vbCrLf)
                Call PortPut(hPort, "**************************" & vbCrLf)
                Call PortPut(hPort, psAVMErrorMsg & vbCrLf)
                Call PortPut(hPort, "**************************" & vbCrLf)
                Call PortPut(hPort, "" & vbCrLf)
            End If


            Call PortPut(hPort, "" & vbCrLf)


            ' GS V A 0 feeds the paper to the cutter and cuts it. Reaching this line is the only
            ' way the function returns True.
            GList = Chr(&H1D) & "VA" & Chr(&H0)         ''走紙到切刀處
            Call PortPut(hPort, GList)
            PrintCheck_K650 = True
        End If
' Errors are ignored during cleanup so that a failed PortClose cannot re-enter the error handler.
L6:
        On Error Resume Next
        PortClose(hPort)
        Exit Function
' After ErrorProc reports the error, control jumps to the cleanup path, and the result stays
' False.
L7:
        Call ErrorProc("PrintCheck_K650")
        GoTo L6
        Resume Next

    End Function

    ''' <summary>
    ''' Prints a refund slip with the machine, time, caller text, amount and a barcode. There is no
    ''' return value, so a port failure shows only as an on-screen message.
    ''' </summary>
    Public Sub AVM_RefundNote(ByVal piRefundAmt As Integer, ByVal psMsg As String, Optional ByVal psComPort As String = "COM2")
        On Error GoTo L1
        Dim CrLf As String, Msg As String, COMMPort As String
        Dim OpenOK As Boolean, hPort As IntPtr = IntPtr.Zero

        CrLf = Chr(13) & Chr(10)
        Msg = ""
        OpenOK = False

        COMMPort = psComPort
        If Not PortOpen(COMMPort, hPort, 9600, 0, 1000, 8) Then
            Msg = _T("無法開啟出單機連接埠", "") & ":" & COMMPort
            frmMsg.ShowMsg(Msg, "", False)
            GoTo L0
        End If

        Msg = Chr(&H1B) & "@"
        Call PortPut(hPort, Msg)


        Msg = "  ***[" & _T("退款憑單", "") & "]***"
        Call PortPut(hPort, Msg & vbCrLf)
        Msg = _T("機台", "") & ": " & gPOSID & vbCrLf
        Call PortPut(hPort, Msg)
        Msg = _T("時間", "") & ": " & gOPDate & "  " & Format(Now(), "HH:mm")
        Msg = Msg & vbCrLf
        Call PortPut(hPort, Msg)
        Msg = "----------------------------" & vbCrLf
        Call PortPut(hPort, Msg)
        Msg = psMsg & vbCrLf
        Call PortPut(hPort, Msg)
        Msg = "----------------------------" & vbCrLf
        Call PortPut(hPort, Msg)
        ' The refund amount prints as a plain integer, without gAmtFmt formatting.
        Msg = "退款金額: " & piRefundAmt & vbCrLf
        Call PortPut(hPort, Msg)
        Msg = "----------------------------" & vbCrLf
        Call PortPut(hPort, Msg)

        Msg = Chr(&H1B) & Chr(&H64) & Chr(&H2)        ''走紙2行
        Call PortPut(hPort, Msg)

        ' GS h sets the barcode height to 80 dots. GS w sets the narrow module width, GS H 2 puts
        ' the human-readable text below the bars, and GS f 0x31 selects font B for that text.
        Msg = Chr(&H1D) & Chr(&H68) + Chr(80)     ''設定條碼高度80
        Call PortPut(hPort, Msg)
        Msg = Chr(&H1D) & Chr(&H77) + Chr(&H2)      ''設定窄單元寬度
        Call PortPut(hPort, Msg)
        Msg = Chr(&H1D) & Chr(&H48) + Chr(2)      ''HRI文字位置置於下方
        Call PortPut(hPort, Msg)
        Msg = Chr(&H1D) & Chr(&H66) + Chr(&H31)
        Call PortPut(hPort, Msg)

        ' The barcode data is the current minutes and seconds followed by the amount padded to at
        ' least 3 digits. At 10:07:42 a refund of 50 gives "0742050", and a refund of 1200 gives
        ' "07421200".
        Msg = Format(Now(), "mmss") & Format(piRefundAmt, "000")
        ' GS k with type 4 prints CODE39, and the data ends with a NUL byte.
        Msg = Chr(&H1D) & "k" & Chr(4) & Msg & vbNullChar
        Call PortPut(hPort, Msg)


        Msg = vbCrLf    ''字與條碼留點空白
        Call PortPut(hPort, Msg)
        Msg = vbCrLf
        Call PortPut(hPort, Msg)
        Msg = vbCrLf
        Call PortPut(hPort, Msg)
        Msg = "----------------------------" & vbCrLf
        Call PortPut(hPort, Msg)

        ' ESC d 5 feeds five lines so the barcode clears the tear point before the cut.
        Msg = Chr(&H1B) & Chr(&H64) + Chr(5)     ''走紙5行
        Call PortPut(hPort, Msg)


        Msg = Chr(&H1D) & "VA" & Chr(&H0)         ''走紙到切刀處
        Call PortPut(hPort, Msg)
' This shared exit closes the port on every path: success, a port that failed to open, and an
' error.
L0:
        On Error Resume Next
        PortClose(hPort)
        Exit Sub

L1:
        Call ErrorProc("AVM_RefundNote")
        GoTo L0
        Resume Next

    End Sub

End Class
