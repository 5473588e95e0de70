Option Compare Text

Imports C1.Win.C1Command

Partial Public Class frmTM88
    Inherits Form

    Function PrintCheck58mm(ByVal pvCPrinter As String,
                            ByVal pvCheckNo As String,
                            Optional ByVal pvChangeMsg As String = "",
                            Optional ByVal pvRePrintFlag As String = "") As Boolean
        ' Any runtime error jumps to ErrorHandler, which logs it and then falls through to Finish,
        ' so the printer port is closed and the function returns False.
        On Error GoTo ErrorHandler

        ' The result stays False on every early exit: a failed connection, a missing check, or an
        ' error. Only a full print run reaches the assignment to True near the end.
        PrintCheck58mm = False
        Dim rsM, rs, rsH As FitsRS
        Dim sTmp As String = ""
        Dim sMsg2 As String = ""
        ' The barcode setting is split later: its first three characters and everything from the
        ' fifth character on go to EscBarCode.
        Dim sPrintBarCode As Object = mvPrintCheckBarCode

        '宣告
        Dim hPort As IntPtr
        Dim sItemName As String
        Dim nPrice As Decimal
        Dim sTypeNo As Object
        Dim nServiceAmt, nTaxCap, nDiscount As Decimal
        Dim nCheckAmt, nCashAmt, nDeductAmt As Object
        Dim nCustTotal As Integer
        Dim sCustNo, dCheckDate As Object
        Dim sPayType, dBillTime As Object
        Dim sPayTypeDscp, sTmpPayType As String
        Dim nQty As Integer
        Dim sItemType As Object
        Dim nAmt As Decimal
        Dim nTmpAmt As Object
        Dim sTblName, sTblSeq, sUserID As String
        Dim nSumQty As Integer
        Dim nAmt2 As Decimal
        Dim sTmpMsg As String
        Dim servType As String
        Dim sPriceCap, sRemark, sInvNo1 As String
        Dim kpType As Object
        Dim sOrderPID As String
        Dim nFreeAmt As Object
        Dim sDeductDetail As String
        Dim nNoUseRAmt As Object
        Dim nDeduct0Amt As Object
        Dim sMsg As Object
        Dim sVIPNo As Object
        Dim nCustPoint As Integer
        Dim nPayAmt1, nPayAmt2, nPayAmt3, nPayAmt4 As Object
        Dim sMPayTypeDscp, sNPayTypeDscp, sNPayTypeDscp1, sNPayTypeDscp2 As String
        Dim sCardTypes As String
        Dim sInvHead0, sInvHead1, sInvHead2, sInvHead3 As String
        Dim sBarCode, sBarCode1 As String
        Dim bcValue As Object
        Dim bcTmp As Object


        ' A non-empty reprint flag is appended to the check-number line as a reprint mark. An
        ' empty flag adds nothing to that line.
        If pvRePrintFlag = "" Then bcTmp = "" Else bcTmp = pvRePrintFlag '重複列印註記

        '開啟出單機連線
        If Not EP_Open(pvCPrinter, hPort, 9600, 0) Then
            ' If the port cannot be opened, a message naming the printer is shown and control
            ' jumps to Finish. Nothing is printed and the result is False.
            sTmp = _T("出單機連線錯誤", "") & ":" & pvCPrinter
            frmMsg.ShowMsg(sTmp, "", False) : GoTo Finish
        End If
        sTmpPayType = ""
        If pvRePrintFlag = "" Then bcTmp = "" Else bcTmp = pvRePrintFlag '重複列印註記

        DoEvents()
        '初始化印表機
        sTmp = ESC & "@"
        EP_Put(pvCPrinter, hPort, sTmp)

        DoEvents()
        ' ESC a with NUL selects left justification. This order is repeated after each centred or
        ' enlarged block so the following lines start at the left margin again.
        sTmp = ESC & "a" & NUL
        EP_Put(pvCPrinter, hPort, sTmp)

        '取資料
        vSQL = "SELECT *"
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)

        vSQL = vSQL & " ORDER BY CheckNo"
        ' Only the first OCHECK row is used. When no row matches, control goes to Finish after the
        ' printer has only been initialised, and the result stays False.
        rsM = goFC.Execute(vSQL)

        If rsM.EOF Then
            GoTo Finish
        Else
            dCheckDate = rsM!CheckDate & ""
            nCheckAmt = ValFS(rsM!CheckAmt & "")
            dBillTime = rsM!BillTime & ""
            nServiceAmt = ValFS(rsM!Service & "")
            nAmt2 = Val(rsM!OrderAmt & "")
            nTaxCap = ValFS(rsM!Tax & "")
            nDiscount = ValFS(rsM!Discount & "")
            nDeductAmt = ValFS(rsM!DeductAmt & "")

            mvServID = rsM!ServID & ""
            mvUserID = rsM!UserID & ""
            sRemark = rsM!Remark & ""
            nCustTotal = ValFS(rsM!CustTotal & "")

            sCustNo = rsM!CustNO & ""
            nCashAmt = Val(rsM!CashAmt & "")
            nPayAmt1 = Val(rsM!PayAmt1 & "")
            nPayAmt2 = Val(rsM!PayAmt2 & "")
            nPayAmt3 = Val(rsM!PayAmt3 & "")
            nPayAmt4 = Val(rsM!PayAmt4 & "")

            sVIPNo = rsM!VIPNo & ""
            nCustPoint = 0
            sPayType = rsM!PayType & ""
            sPayTypeDscp = ""
            ' The pay-type label in mvPayTypeDscp is chosen here. An empty pay type gives 現收 when
            ' the check amount is positive, otherwise 結帳. A code that GetCodeDscp cannot resolve
            ' gives 複式. A resolved code is shown alone, or with +現金 when part of the bill was paid
            ' in cash.
            If sPayType = "" Then
                sPayTypeDscp = _T("現收", "")
                If nCheckAmt > 0 Then
                    mvPayTypeDscp = "(" & _T("現收", "") & ")"

                Else
                    mvPayTypeDscp = "(" & _T("結帳", "") & ")"

                End If

            Else
                If Not GetCodeDscp("PayType", sPayType, sPayTypeDscp) Then
                    mvPayTypeDscp = "(" & _T("複式", "") & ")"


                Else
                    If nCashAmt > 0 Then
                        mvPayTypeDscp = "(" & sPayTypeDscp & "+" & _T("現金", "") & ")"
                    Else

                        mvPayTypeDscp = "(" & sPayTypeDscp & ")"
                    End If

                End If

            End If
            sInvNo1 = ""
            sCardTypes = ""

            ' Invoice numbers are collected only for a bill that has a bill time and only when the
            ' check-invoice flag is Y. Several invoices are joined with "/", for example "A/B",
            ' and their card types are joined in the same InvNo order.
            If dBillTime <> "" And msPrintCheckInvNo = "Y" Then
                '取發票號碼
                vSQL = "Select * From INVOICE "
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
                vSQL = vSQL & "   AND DelMark = '' "

                vSQL = vSQL & " ORDER BY InvNo"

                rs = goFC.Execute(vSQL)
                While Not rs.EOF
                    If sInvNo1 = "" Then
                        sInvNo1 = rs!InvNo & ""
                        sCardTypes = rs!CardType & ""

                    Else
                        sInvNo1 = sInvNo1 & "/" & rs!InvNo & ""
                        sCardTypes = sCardTypes & "/" & rs!CardType & ""

                    End If

                    rs.MoveNext()
                End While
            End If

            ' Card types are appended to the pay label only when the resolved description is 信用卡
            ' and card-type input is enabled.
            If sPayTypeDscp = _T("信用卡", "") Then
                If gvInputCardType = "Y" Then
                    mvPayTypeDscp = mvPayTypeDscp & "" & sCardTypes

                End If

            End If

            sTblName = ""
            sUserID = ""
            sTblSeq = ""
            ' In sorted mode the rows are aggregated: identical items within one order are grouped
            ' and their Qty and Amt are summed. Lines with a non-zero price but a zero amount are
            ' excluded here, because the second pass after the item loop prints them. Otherwise
            ' the raw ORDERI rows are read in order-time and list order.
            If msPrintCheckSort = "Y" Then
                vSQL = "SELECT i.OrderPID, i.TblName, i.TblSeq, i.TypeNo "
                vSQL = vSQL & "   , i.ItemType, i.ItemName "
                vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
                vSQL = vSQL & "   , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
                vSQL = vSQL & " FROM ORDERI i "
                vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
                vSQL = vSQL & "   AND Not (i.Price <> 0 AND i.Amt = 0 ) "

                vSQL = vSQL & " GROUP BY i.OrderPID, i.TblName, i.TblSeq "
                vSQL = vSQL & "   , i.TypeNo, i.ItemName"
                vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
                vSQL = vSQL & " ORDER BY i.OrderPID, i.TblName, i.TblSeq, i.TypeNo, i.ItemName  "

            Else
                vSQL = "SELECT *"
                vSQL = vSQL & " From ORDERI"
                vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
            End If

            rs = goFC.Execute(vSQL)
            ' The table name, sequence and order id for the header come from the first item row.
            ' mvOrderPID is seeded only here, so the first order in the item loop gets no
            ' merged-table heading. With no item rows the header falls back to ORDERH, and the
            ' item loop below prints nothing.
            If Not rs.EOF Then
                sOrderPID = rs!OrderPID & ""
                sTblName = rs!TblName & ""
                sTblSeq = rs!TblSeq & ""
                mvOrderPID = sOrderPID

            Else
                vSQL = "SELECT *"
                vSQL = vSQL & " FROM ORDERH h "
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)

                vSQL = vSQL & " order by OrderPID "
                rsH = goFC.Execute(vSQL)
                If Not rsH.EOF Then
                    sOrderPID = rsH!OrderPID & ""
                    sTblName = rsH!TblName & ""
                    sTblSeq = rsH!TblSeq & ""

                End If

            End If

            ' For this customer setting, the company name is printed at double height and width
            ' before the normal header. ESC ! and FS ! are then reset to 0.
            If gvCustApp = "YAMA" Then
                '設定字體大小
                sTmp = ESC & Chr(&H21) & Chr(Val("&H" & "30"))
                EP_Put(pvCPrinter, hPort, sTmp)

                ' FS ! 0x0C sets double width and double height for the Kanji character set. This
                ' matches ESC ! 0x30 for single-byte text, so mixed text is enlarged uniformly.
                sTmp = FS & Chr(&H21) & Chr(Val("&H" & "0C"))
                EP_Put(pvCPrinter, hPort, sTmp)

                ' 第一行為公司名稱
                sTmp = "    " & gCorpName & vbCrLf
                EP_Put(pvCPrinter, hPort, sTmp)

                '還原字體大小
                sTmp = ESC & Chr(&H21) & Chr(Val("&H" & "0"))
                EP_Put(pvCPrinter, hPort, sTmp)
                sTmp = FS & Chr(&H21) & Chr(Val("&H" & "0"))
                EP_Put(pvCPrinter, hPort, sTmp)

            End If

            '第二行為帳單單號 [帳單單號:xxxx (客號:xxx若有)
            If mvPrintCheckNoTime = "Y" Or gvHideTimeMark = "P" Then         '隱藏時分標記
                ' The printed number is reshaped according to where the dash falls. For 134-12-02
                ' the seventh character is "-", so a C is inserted, followed by Mid from position
                ' 9. For 03010101-01 the seventh character is a digit, so -C is inserted between
                ' the first eight characters and the last two.
                If Mid(pvCheckNo, 7, 1) = "-" Then '算帳單134-12-02 / 404-12-01
                    bcValue = LeftFS(pvCheckNo, 7) & "C" & Mid(pvCheckNo, 9)
                Else '算帳單03010101-01
                    bcValue = LeftFS(pvCheckNo, 8) & "-C" & RightFS(pvCheckNo, 2)
                End If

            Else
                bcValue = pvCheckNo

            End If

            If mvPrintCheckNoCheckNo = "Y" Then
                ' When this flag is Y, the number is replaced by the bill time in hhmm followed by
                ' the last character of the previous value.
                bcValue = Format(dBillTime, "hhmm") & RightFS(bcValue, 1)
            End If

            sTmp = ESC & Chr(&H21) & Chr(Val("&H" & "30"))
            EP_Put(pvCPrinter, hPort, sTmp)

            sTmp = FS & Chr(&H21) & Chr(Val("&H" & "0C"))
            EP_Put(pvCPrinter, hPort, sTmp)

            ' The table line below is printed enlarged, using the same ESC ! and FS ! pair as the
            ' company name. Both modes are reset to 0 right after it.
            sTmp = ESC & "a" & NUL
            EP_Put(pvCPrinter, hPort, sTmp)

            ' When mvPrintCheckNoTblName is Y, the table line is omitted entirely. Otherwise the
            ' table sequence is shown unless msPrintNoSeqNo suppresses it.
            If mvPrintCheckNoTblName = "Y" Then

            Else
                If msPrintNoSeqNo = "Y" Then
                    sTmp = "[" & _T("帳單", "") & "] " & sTblName & vbCrLf
                Else
                    sTmp = "[" & _T("帳單", "") & "] " & sTblName & "-" & sTblSeq & vbCrLf
                End If
                EP_Line(pvCPrinter, hPort, sTmp)
            End If

            sTmp = ESC & Chr(&H21) & Chr(Val("&H" & "0"))
            EP_Put(pvCPrinter, hPort, sTmp)

            sTmp = FS & Chr(&H21) & Chr(Val("&H" & "0"))
            EP_Put(pvCPrinter, hPort, sTmp)

            sTmp = ESC & "a" & NUL
            EP_Put(pvCPrinter, hPort, sTmp)


            '設定行距3mm
            EscSetSpace(hPort)

            sInvHead0 = ""
            sInvHead1 = ""
            sInvHead2 = ""
            sInvHead3 = ""

            ' The invoice header lines are read from parameters, upper-cased and centred with ESC
            ' a 1. Head 0 is always printed, even when empty. Head 3 is printed only if head 1 or
            ' head 2 has text.
            If msPrintCheckInvHead = "Y" Then
                If goFC.GetParamValue("InvHead0", sInvHead0) Then sInvHead0 = UCase(sInvHead0)
                If goFC.GetParamValue("InvHead1", sInvHead1) Then sInvHead1 = UCase(sInvHead1)
                If goFC.GetParamValue("InvHead2", sInvHead2) Then sInvHead2 = UCase(sInvHead2)
                If goFC.GetParamValue("InvHead3", sInvHead3) Then sInvHead3 = UCase(sInvHead3)

                sTmp = ESC & "a" & Chr(&H1)
                EP_Put(pvCPrinter, hPort, sTmp)

                sTmp = "" & sInvHead0
                EP_Line(pvCPrinter, hPort, sTmp)

                If sInvHead1 <> "" Then
                    sTmp = sInvHead1
                    EP_Line(pvCPrinter, hPort, sTmp)

                End If
                If sInvHead2 <> "" Then
                    sTmp = sInvHead2
                    EP_Line(pvCPrinter, hPort, sTmp)

                End If
                If sInvHead1 & sInvHead2 = "" Then
                    sInvHead3 = ""
                End If
                If sInvHead3 <> "" Then
                    sTmp = sInvHead3
                    EP_Line(pvCPrinter, hPort, sTmp)
                End If
                sTmp = ESC & "a" & NUL
                EP_Put(pvCPrinter, hPort, sTmp)
            End If
            ' The check-number line carries the reshaped number, the pay label and the reprint
            ' mark. When msPrintCheckNoNo is Y, only the label and the mark are printed.
            If msPrintCheckNoNo <> "Y" Then '列印單號
                sTmp = _T("單號", "") & ": " & bcValue & " " & mvPayTypeDscp & "" & bcTmp
            Else
                sTmp = " " & mvPayTypeDscp & "" & bcTmp
            End If
            EP_Line(pvCPrinter, hPort, sTmp)

            ' A customer number of 16 or more characters on a non-cash bill is masked to its last
            ' four characters. Any shorter value, or any value on a cash bill, is printed as is.
            If sCustNo <> "" Then
                If Len(sCustNo) >= 16 And sPayType <> "" Then
                    sTmp = "[XXXX-XXXX-XXXX-" & RightFS(sCustNo, 4) & "]"
                    EP_Line(pvCPrinter, hPort, sTmp)
                Else
                    sTmp = "[" & sCustNo & "]"
                    EP_Line(pvCPrinter, hPort, sTmp)
                End If
            End If

            ' The cashier's user id is printed when the check has one. Otherwise the POS machine
            ' id is printed instead.
            If mvUserID = "" Then
                sTmp = _T("機台", "") & ": " & gPOSID
                EP_Line(pvCPrinter, hPort, sTmp)
            Else
                sTmp = _T("收銀", "") & ": " & mvUserID
                EP_Line(pvCPrinter, hPort, sTmp)
            End If

            '第三行為列印日期及時間 印單: 民國yyy-MM-dd Now   hh:mm
            If Val(nCustTotal) < 1 Then
                sTmp = _T("印單", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
            Else
                sTmp = _T("印單", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
            End If
            EP_Line(pvCPrinter, hPort, sTmp)

            '第四行為會員編號 會員編號:xxxxxxxxxxxx
            If sVIPNo <> "" Then

                sTmp = "" & _T("會員編號", "") & ": " & sVIPNo & ""

                ' With the VIP-name flag set, the member line is replaced by name and number from
                ' CUST, with the point total added when gdVIPPointRate is positive. rsM is reused
                ' here, after which the check row is no longer needed.
                If msPrintCheckVipName = "Y" Then
                    vSQL = "select CustNo, CustName, TBonusAmt, TPoint "
                    vSQL = vSQL & " From CUST "
                    vSQL = vSQL & " Where CustNo = " & QuotStr(sVIPNo)

                    rsM = goFC.Execute(vSQL)
                    If Not rsM.EOF Then
                        If Val(gdVIPPointRate) > 0 Then
                            sTmp = _T("會員", "") & ": " & rsM!CustName & "(" & sVIPNo & ")" & " " & _T("點數", "") & ":" & rsM!TPoint
                        Else
                            sTmp = _T("會員", "") & ": " & rsM!CustName & "(" & sVIPNo & ")"
                        End If

                        ' nCustPoint is filled only on this path. Without the VIP-name flag or a
                        ' matching CUST row it stays 0, and 0 is what the balance lines below then
                        ' print.
                        nCustPoint = Val(rsM!TBonusAmt & "")

                    End If


                End If
                EP_Line(pvCPrinter, hPort, sTmp)

            End If


            '第五行為發票號碼
            If dBillTime <> "" And msPrintCheckInvNo = "Y" Then

                sTmp = _T("發票號碼", "") & ": " & sInvNo1
                EP_Line(pvCPrinter, hPort, sTmp)

            End If

            '設定字體大小
            sTmp = ESC & Chr(&H21) & Chr(Val("&H" & "0"))
            ' The mode command is prefixed with its length as two bytes, low byte first. For ESC !
            ' 0 the length is 3, giving Chr(3) & Chr(0).
            sTmp = Chr(Len(sTmp) Mod 256) & Chr(Len(sTmp) \ 256) & sTmp
            EP_Put(pvCPrinter, hPort, sTmp)

            ' 第六行為分隔線
            sTmp = ("------------------------------")
            EP_Line(pvCPrinter, hPort, sTmp)

            ' 第八行 列出品名 x 數量 價格
            sTmp = (" " & _T("品名", "") & " x " & _T("數量", "") & "             " & _T("金額", ""))
            ' The column layout is a 24-character name field, one space and a 5-character amount,
            ' which fills the 30-character separator width.
            EP_Line(pvCPrinter, hPort, sTmp)

            ' 第九行分隔線
            sTmp = ("------------------------------")
            EP_Line(pvCPrinter, hPort, sTmp)

            ' GetSetting reads the AP7/KP registry settings of the application. With EscP_DH set
            ' to Y, ESC ! 0x10 and FS ! 0x08 switch on double-height print. This stays in effect
            ' for the whole item list until the reset after the loops.
            sMsg2 = GetSetting("AP7", "KP", "EscP_DH", "")
            If sMsg2 = "Y" Then
                'p3点7型への強調印刷指令 //20150326 加入可修改設定
                sTmp = ESC & Chr(&H21) & Chr(&H10)
                EP_Put(pvCPrinter, hPort, sTmp)

                sTmp = FS & Chr(&H21) & Chr(&H8)
                EP_Put(pvCPrinter, hPort, sTmp)
            End If

            nSumQty = 0
            nFreeAmt = 0
            nNoUseRAmt = 0
            ' Each row of rs becomes one printed item line, unless it is skipped through NextRec.
            ' The loop also accumulates nSumQty, the item count, and nFreeAmt, the deduction
            ' total, which the footer uses.
            Do While Not rs.EOF
                sItemName = rs!ItemName & ""
                sItemType = rs!ItemType & ""
                sPriceCap = rs!PriceCap & ""
                nPrice = ValFS(rs!Price & "")
                sTypeNo = Val(rs!TypeNo & "")
                nQty = Val(rs!Qty & "")
                nAmt = Val(rs!Amt & "")
                sOrderPID = rs!OrderPID & ""
                kpType = rs!RefKPType & ""
                servType = rs!ServType & ""
                ' For names already ending in ")", the size caps 例 and 小 are dropped, so no extra
                ' suffix is printed after the parenthesis.
                If RightFS(sItemName, 1) = ")" Then
                    Select Case sPriceCap
                        Case _T("例", ""), _T("小", "")
                            sPriceCap = ""
                    End Select
                End If
                sMsg = sItemName


                ' The service type is appended in brackets unless mvChkNoServType is Y. It is also
                ' left out when the table name starts with one of the takeaway or delivery
                ' prefixes; these Case branches are intentionally empty.
                If servType <> "" Then
                    If mvChkNoServType <> "Y" Then
                        Select Case LeftFS(sTblName, 2)
                            Case _T("外賣", ""), _T("外帶", "")
                            Case _T("外送", "")

                            Case Else
                                sMsg = sMsg & "[" & servType & "]"
                        End Select
                    End If
                End If
                ' TypeNo values of 100 or more, and item type ND, get a *ND marker.
                If sTypeNo >= 100 Or sItemType = "ND" Then
                    sMsg = sMsg & "*ND"
                End If

                ' A row from a different order than the last one printed starts a merged-table
                ' block. The block begins with a heading naming that order and a one-line feed
                ' through ESC d 1. mvOrderPID is then updated so the heading appears once per
                ' order.
                If sOrderPID <> mvOrderPID Then
                    sTmp = " ." & _T("併單桌", "") & ":" & sOrderPID & "."
                    sTmp = Chr(Len(sTmp) Mod 256) & Chr(Len(sTmp) \ 256) & sTmp
                    EP_Put(pvCPrinter, hPort, sTmp)
                    sTmp = ESC & "d" & Chr(&H1)
                    sTmp = Chr(Len(sTmp) Mod 256) & Chr(Len(sTmp) \ 256) & sTmp
                    EP_Put(pvCPrinter, hPort, sTmp)
                    mvOrderPID = sOrderPID

                End If

                ' Rows with zero quantity are skipped after the merged-table heading has been
                ' handled. A block whose rows are all zero still gets its heading.
                If nQty = 0 Then
                    GoTo NextRec
                End If
                Select Case sItemType
                    Case "S1", "SN" '優待贈送
                        ' With the skip flag set, a zero-priced gift item takes its display price
                        ' from the numeric Remark of its MenuItem row. For example, a Remark of 50
                        ' and a quantity of 2 print an amount of 100. A Remark of 0, or no
                        ' matching row, leaves the amount at 0.
                        If msPrintCheckSkip = "Y" And nPrice = 0 Then
                            nDeduct0Amt = 0
                            vSQL = "Select Remark From MenuItem"
                            vSQL = vSQL & " Where ItemName = " & QuotStr(sItemName)
                            vSQL = vSQL & "   And TypeNo = " & Val(sTypeNo)
                            rsH = goFC.Execute(vSQL)
                            If Not rsH.EOF Then
                                nDeduct0Amt = Val(rsH!Remark & "")
                                If nDeduct0Amt > 0 Then
                                    nPrice = nDeduct0Amt
                                    nAmt = nPrice * nQty
                                End If
                            End If
                        End If

                    Case "S2", "S3", "SX" '優待扣款
                        ' With the skip flag set, zero-amount deductions are hidden.
                        ' Positive-priced deductions whose name starts with "^" are hidden too.
                        ' Printed deductions are prefixed with " -".
                        If msPrintCheckSkip = "Y" Then
                            If Val(nAmt) = 0 Then
                                GoTo NextRec
                            End If
                            If nPrice > 0 And LeftFS(sItemName, 1) = "^" Then GoTo NextRec
                        End If
                        sMsg = " -" & sMsg
                        If nPrice >= 0 Then
                            nSumQty = nSumQty + nQty
                        End If

                    ' Discount lines are wrapped in parentheses and are not counted in nSumQty. S1
                    ' and SN gift lines are not counted either. All other item types add their
                    ' quantity only when the price is non-negative.
                    Case "A1", "T1", "AN", "TN" '折扣扣款
                        If msPrintCheckSkip = "Y" And Val(nAmt) = 0 Then GoTo NextRec
                        sMsg = " (" & sMsg & ")"

                    Case "NT" '新台幣
                        nNoUseRAmt = nNoUseRAmt + nAmt

                        If nPrice >= 0 Then
                            nSumQty = nSumQty + nQty
                        End If

                    Case Else
                        If nPrice >= 0 Then
                            nSumQty = nSumQty + nQty
                        End If

                End Select
                sDeductDetail = ""
                ' A negative price marks a deduction line, whose amount goes into nFreeAmt. When
                ' mvChkNoDeductDetail is Y, deductions without a kitchen type whose name does not
                ' start with 支出 are only added to nFreeAmt, and no line is printed.
                If nPrice < 0 Then
                    '以 kpType 為空或類別(商品)者 或扣帳結轉(item)時的優待扣款
                    If mvChkNoDeductDetail = "Y" Then
                        If kpType = "" And LeftFS(sItemName, 2) <> _T("支出", "") Then
                            nFreeAmt = nFreeAmt + Val(nAmt)
                            GoTo NextRec
                        End If


                    End If
                    ' A grouped row carries no Remark column, so in sorted mode the original
                    ' ORDERI rows are read again by order, name and price. Their remarks are
                    ' concatenated and their amounts are summed into nFreeAmt.
                    If msPrintCheckSort = "Y" Then
                        vSQL = "Select Remark, Amt "
                        vSQL = vSQL & " From ORDERI"
                        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                        vSQL = vSQL & "   AND OrderPID = " & QuotStr(sOrderPID)
                        vSQL = vSQL & "   AND ItemName = " & QuotStr(sItemName)
                        vSQL = vSQL & "   AND Price = " & Val(nPrice)

                        vSQL = vSQL & " order by OrderTime"
                        rsH = goFC.Execute(vSQL)
                        Do While Not rsH.EOF
                            If sItemName <> _T("支出", "") Then
                                Select Case sItemType
                                    ' Types IA, NS, SN and SX are excluded from nFreeAmt. Rows
                                    ' named exactly 支出 are excluded as well, though their remarks
                                    ' are still shown.
                                    Case "IA", "NS", "SN", "SX" '存入、扣佣
                                    Case Else
                                        nFreeAmt = nFreeAmt + Val(rsH!Amt & "")
                                End Select
                            End If

                            sDeductDetail = sDeductDetail & rsH!Remark
                            rsH.MoveNext()
                        Loop

                    Else
                        If sItemName <> _T("支出", "") Then
                            Select Case sItemType
                                Case "IA", "NS", "SN", "SX" '存入、扣佣
                                Case Else
                                    nFreeAmt = nFreeAmt + nAmt
                            End Select
                        End If
                        sDeductDetail = rs!Remark & ""
                    End If
                    If sDeductDetail <> "" Then sMsg = sMsg & "[" & sDeductDetail & "]"
                Else
                    ' For normal items, remarks are printed only when msPrintCheckItemRemark is Y.
                    ' They come from the same re-query in sorted mode, or from the row itself
                    ' otherwise.
                    If msPrintCheckItemRemark = "Y" Then
                        If msPrintCheckSort = "Y" Then
                            vSQL = "Select Remark, Amt "
                            vSQL = vSQL & " From ORDERI"
                            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                            vSQL = vSQL & "   AND OrderPID = " & QuotStr(sOrderPID)
                            vSQL = vSQL & "   AND ItemName = " & QuotStr(sItemName)
                            vSQL = vSQL & "   AND Price = " & Val(nPrice)

                            vSQL = vSQL & " order by OrderTime"
                            rsH = goFC.Execute(vSQL)
                            Do While Not rsH.EOF
                                sDeductDetail = sDeductDetail & rsH!Remark
                                rsH.MoveNext()
                            Loop

                        Else
                            sDeductDetail = rs!Remark & ""
                        End If
                        If sDeductDetail <> "" Then sMsg = sMsg & "[" & sDeductDetail & "]"
                    End If
                End If
                sMsg2 = ""
                ' A line with a non-zero price but no amount is printed as complimentary (招待). In
                ' place of the amount it shows the nominal value qty times price, unless
                ' mvPrintCheckNoFreeAmt is Y. In sorted mode such rows never reach this loop and
                ' are printed by the pass below instead.
                If nPrice <> 0 And nAmt = 0 And nQty <> 0 Then
                    nTmpAmt = nQty * nPrice
                    sMsg2 = ""
                    If sPriceCap = "" Then
                        sMsg2 = sMsg2 & sItemName
                    Else
                        sMsg2 = sMsg2 & sItemName & "-" & sPriceCap
                    End If
                    If mvPrintCheckNoFreeAmt = "Y" Then
                        sMsg2 = sMsg2 & " x" & nQty
                    Else
                        sMsg2 = sMsg2 & " x" & nQty & "(" & nTmpAmt & ")"
                    End If
                    If LenB(sMsg2) <= 24 Then
                        sTmp = FixLenLeft(sMsg2, 24) & " " & _T("招待", "")
                        EP_Line(pvCPrinter, hPort, sTmp)
                    Else
                        sTmp = FixLenLeft(sMsg2, 24) & " " & _T("招待", "")
                        EP_Line(pvCPrinter, hPort, sTmp)
                    End If

                Else

                    If sPriceCap = "" Then
                        sMsg2 = sMsg2 & sMsg
                    ElseIf sPriceCap = _T("時價", "") Then
                        ' A 時價 cap shows the actual unit price in parentheses, for example
                        ' "Fish(350)". Any other non-empty cap is appended after a dash.
                        sMsg2 = sMsg2 & sMsg & "(" & nPrice & ")"
                    Else
                        sMsg2 = sMsg2 & sMsg & "-" & sPriceCap
                    End If
                    sMsg2 = sMsg2 & " x" & nQty
                    ' LenB counts bytes, so double-byte names fill the 24-column field faster. A
                    ' text that fits gets the right-aligned 5-character amount on the same line. A
                    ' longer text gets its own line, and the amount follows on the next line after
                    ' 25 spaces, so it stays in the same column.
                    If LenB(sMsg2) <= 24 Then
                        sTmp = FixLenLeft(sMsg2, 24) & " " & FixLenRight(FormatFS(nAmt, gAmtFmt), 5)
                        EP_Line(pvCPrinter, hPort, sTmp)
                    Else
                        sTmp = sMsg2
                        EP_Line(pvCPrinter, hPort, sTmp)
                        sTmp = Space(25) & FixLenRight(FormatFS(nAmt, gAmtFmt), 5)
                        EP_Line(pvCPrinter, hPort, sTmp)
                    End If
                End If

NextRec:
                rs.MoveNext()
            Loop
            ' Second pass for sorted mode: it prints the complimentary lines excluded from the
            ' first query. These are grouped by order, name, price type, cap, service type and
            ' price. Their quantity is added to nSumQty, but their amounts are not.
            If msPrintCheckSort = "Y" Then
                vSQL = "SELECT i.OrderPID "
                vSQL = vSQL & "   , i.ItemName"
                vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
                vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
                vSQL = vSQL & " FROM ORDERI i "
                vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
                vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "

                vSQL = vSQL & " GROUP BY i.OrderPID"
                vSQL = vSQL & "   , i.ItemName"
                vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "

                vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType"
                rs = goFC.Execute(vSQL)
                Do While Not rs.EOF
                    sItemName = rs!ItemName & ""
                    sPriceCap = rs!PriceCap & ""
                    nQty = Val(rs!Qty & "")
                    nPrice = Val(rs!Price & "")
                    nTmpAmt = nQty * nPrice
                    sTmpMsg = _T("招待", "")
                    If nAmt = 0 And UCase(sTmpPayType) = "F" Then
                        sTmpMsg = _T("招待", "")
                    End If
                    If nQty = 0 Then
                        GoTo NextRec2
                    End If

                    nSumQty = nSumQty + nQty

                    sMsg2 = ""
                    If sPriceCap = "" Then
                        sMsg2 = sMsg2 & sItemName
                    Else
                        sMsg2 = sMsg2 & sItemName & "-" & sPriceCap
                    End If
                    If mvPrintCheckNoFreeAmt = "Y" Then
                        sMsg2 = sMsg2 & " x" & nQty
                    Else
                        sMsg2 = sMsg2 & " x" & nQty & "(" & nTmpAmt & ")"
                    End If
                    If LenB(sMsg2) <= 24 Then
                        sTmp = FixLenLeft(sMsg2, 24) & " " & _T("招待", "")
                        EP_Line(pvCPrinter, hPort, sTmp)
                    Else
                        sTmp = FixLenLeft(sMsg2, 24) & " " & _T("招待", "")
                        EP_Line(pvCPrinter, hPort, sTmp)
                    End If

NextRec2:
                    rs.MoveNext()
                Loop
            End If
            ' 第e行為分隔線
            '取消超寬印刷
            sTmp = ESC & Chr(&H21) & Chr(Val("&H" & "0"))
            EP_Put(pvCPrinter, hPort, sTmp)

            sTmp = FS & Chr(&H21) & Chr(Val("&H" & "0"))
            EP_Put(pvCPrinter, hPort, sTmp)

            sTmp = ("------------------------------")
            EP_Line(pvCPrinter, hPort, sTmp)
            ' The item total from nSumQty is printed only when the chkCountItem setting under
            ' AP7/WS is Y.
            If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
                sTmp = ("                  <" & _T("合計", "") & ": " & nSumQty & _T("份", "") & ">")
                EP_Line(pvCPrinter, hPort, sTmp)
            End If

            ' Consumption is OrderAmt minus nFreeAmt. Deduction amounts are normally negative, so
            ' for example 1000 - (-100) prints 1100. The deduction line below then shows the -100.
            If nFreeAmt <> 0 Then
                sTmp = _T("消費額", "") & ": " & FixLenRight(Format(nAmt2 - nFreeAmt, gAmtFmt), 8) & _T("元", "")
                EP_Line(pvCPrinter, hPort, sTmp)
            Else
                sTmp = _T("消費額", "") & ": " & FixLenRight(Format(nAmt2, gAmtFmt), 8) & _T("元", "")
                EP_Line(pvCPrinter, hPort, sTmp)
            End If


            If Val(nServiceAmt) > 0 Then
                sTmp = FixLenRight(Format(nServiceAmt, gAmtFmt), 8) & _T("元", "")
                sTmp = _T("服務費", "") & ": " & sTmp
                EP_Line(pvCPrinter, hPort, sTmp)
            End If

            If nFreeAmt <> 0 Then
                sTmp = _T("抵扣額", "") & ": " & FixLenRight(Format(nFreeAmt, gAmtFmt), 8) & _T("元", "")
                EP_Line(pvCPrinter, hPort, sTmp)
            End If

            ' A positive discount prints as a negative figure. The check remark is added in angle
            ' brackets unless chkNoDiscountNote is Y.
            If Val(nDiscount) > 0 Then
                If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then
                    sTmp = FixLenRight("-" & Format(nDiscount, gAmtFmt), 8) & _T("元", "") & " "
                    sTmp = _T("折扣額", "") & ": " & sTmp
                Else
                    If sRemark = "" Then
                        sTmp = FixLenRight("-" & Format(nDiscount, gAmtFmt), 8) & _T("元", "") & " "
                    Else
                        sTmp = FixLenRight("-" & Format(nDiscount, gAmtFmt), 8) & _T("元", "") & "  <" & sRemark & ">"

                    End If

                    sTmp = "折扣額: " & sTmp

                End If

                EP_Line(pvCPrinter, hPort, sTmp)

            End If

            ' Tax is printed only when positive, labelled with mvTaxCap.
            If Val(nTaxCap) > 0 Then
                sTmp = FixLenRight(Format(nTaxCap, gAmtFmt), 8) & _T("元", "") & " "
                sTmp = mvTaxCap & ":" & sTmp
                EP_Line(pvCPrinter, hPort, sTmp)

            End If


            ' Any non-zero deduct amount is printed under the caption from gvDeductAmtCap.
            ' Customer check type 4 adds the balance from nCustPoint, which is 0 unless the VIP
            ' lookup above filled it.
            If Val(nDeductAmt) <> 0 Then
                sTmp = FixLenRight(Format(nDeductAmt, "#,##0"), 8) & _T("元", "") & " "
                sTmp = gvDeductAmtCap + ": " + sTmp
                If gvCustCheckType = "4" Then
                    sTmp = sTmp & ", " & _T("餘額", "") & ": " & Format(nCustPoint, "#,##0")

                End If
                EP_Line(pvCPrinter, hPort, sTmp)

            End If

            ' A stored-value top-up check with customer check type 4 also prints the balance after
            ' the top-up, taken from nCustPoint.
            If sTblName = _T("會員加值", "") Then
                If gvCustCheckType = "4" Then
                    sTmp = _T("加值後餘額", "") & ": " & Format(nCustPoint, "#,##0")
                    EP_Line(pvCPrinter, hPort, sTmp)
                End If
            End If

            sTmp = ""
            EP_Line(pvCPrinter, hPort, sTmp)

            '倍高倍寬印刷
            sTmp = ESC & Chr(&H21) & Chr(Val("&H" & "30"))
            ' The grand total is printed at double height and width, with the same two-byte length
            ' prefix on each mode command. Both modes are reset right after the total line.
            sTmp = Chr(Len(sTmp) Mod 256) & Chr(Len(sTmp) \ 256) & sTmp
            EP_Put(pvCPrinter, hPort, sTmp)

            sTmp = FS & Chr(&H21) & Chr(Val("&H0C"))
            sTmp = Chr(Len(sTmp) Mod 256) & Chr(Len(sTmp) \ 256) & sTmp
            EP_Put(pvCPrinter, hPort, sTmp)

            '第f行為總計! 總計:xxx
            sTmp = _T("總計", "") & ":" & Format(nCheckAmt, gAmtFmt) & _T("元", "")
            sTmp = FixLenLeft(sTmp, PASSTHROUGH)


            EP_Line(pvCPrinter, hPort, sTmp)
            '取消倍高倍寬印刷
            sTmp = ESC & Chr(&H21) & Chr(Val("&H" & "0"))
            sTmp = Chr(Len(sTmp) Mod 256) & Chr(Len(sTmp) \ 256) & sTmp
            EP_Put(pvCPrinter, hPort, sTmp)

            sTmp = FS & Chr(&H21) & Chr(Val("&H" & "0"))
            sTmp = Chr(Len(sTmp) Mod 256) & Chr(Len(sTmp) \ 256) & sTmp
            EP_Put(pvCPrinter, hPort, sTmp)

            '找錢
            If (msPrintCheckChange = "Y") And (dBillTime <> "") Then
                ' The change message from the caller is printed only for a settled bill, that is
                ' one with a bill time, and only when msPrintCheckChange is Y. An empty message
                ' prints nothing.
                If pvChangeMsg = "" Then sTmpMsg = "" Else sTmpMsg = pvChangeMsg
                If sTmpMsg <> "" Then
                    sTmp = sTmpMsg
                    EP_Put(pvCPrinter, hPort, sTmp)
                End If
            End If

            ' 第分隔行
            sTmp = ""
            EP_Line(pvCPrinter, hPort, sTmp)

            sBarCode = ""
            sBarCode1 = ""

            ' The fourth character of the barcode setting is dropped between the two parts. An
            ' empty setting passes two empty parts to EscBarCode together with the check amount
            ' and the check number.
            If sPrintBarCode <> "" Then
                sBarCode = Mid(sPrintBarCode, 1, 3)
                sBarCode1 = Mid(sPrintBarCode, 5)
            End If

            EscBarCode(hPort, sBarCode, sBarCode1, nCheckAmt, pvCheckNo)
            ' 第分隔行
            sTmp = ""
            EP_Line(pvCPrinter, hPort, sTmp)

            sMPayTypeDscp = ""
            sNPayTypeDscp = ""
            sNPayTypeDscp1 = ""
            sNPayTypeDscp2 = ""
            sTmp = ""
            ' Pay type X lists every non-zero tender in parentheses. Any other non-empty pay type
            ' does the same only when some cash was also taken. Cash is shown when non-zero, and
            ' the four pay amounts only when positive, labelled by getMainPayType.
            If sPayType = "X" Then
                getMainPayType(sMPayTypeDscp, sNPayTypeDscp, sNPayTypeDscp1, sNPayTypeDscp2)
                sTmp = "  ("
                EP_Put(pvCPrinter, hPort, sTmp)
                sTmp = ""

                If nCashAmt <> 0 Then
                    sTmp = sTmp & _T("現金", "") & ":" & Format(nCashAmt, gAmtFmt) & " "
                End If

                If nPayAmt1 > 0 Then
                    sTmp = sTmp & sMPayTypeDscp & ":" & Format(nPayAmt1, gAmtFmt) & " "
                End If

                If nPayAmt2 > 0 Then
                    sTmp = sTmp & sNPayTypeDscp & ":" & Format(nPayAmt2, gAmtFmt) & " "
                End If

                If nPayAmt3 > 0 Then
                    sTmp = sTmp & sNPayTypeDscp1 & ":" & Format(nPayAmt3, gAmtFmt) & " "
                End If

                If nPayAmt4 > 0 Then
                    sTmp = sTmp & sNPayTypeDscp2 & ":" & Format(nPayAmt4, gAmtFmt)
                End If

                EP_Put(pvCPrinter, hPort, sTmp)

                sTmp = ")"
                EP_Line(pvCPrinter, hPort, sTmp)

            ElseIf sPayType <> "" And nCashAmt <> 0 Then
                getMainPayType(sMPayTypeDscp, sNPayTypeDscp, sNPayTypeDscp1, sNPayTypeDscp2)
                sTmp = "  ("
                EP_Put(pvCPrinter, hPort, sTmp)
                sTmp = ""

                If nCashAmt <> 0 Then
                    sTmp = sTmp & _T("現金", "") & ":" & Format(nCashAmt, gAmtFmt) & " "
                End If

                If nPayAmt1 > 0 Then
                    sTmp = sTmp & sMPayTypeDscp & ":" & Format(nPayAmt1, gAmtFmt) & " "
                End If

                If nPayAmt2 > 0 Then
                    sTmp = sTmp & sNPayTypeDscp & ":" & Format(nPayAmt2, gAmtFmt) & " "
                End If

                If nPayAmt3 > 0 Then
                    sTmp = sTmp & sNPayTypeDscp1 & ":" & Format(nPayAmt3, gAmtFmt) & " "
                End If

                If nPayAmt4 > 0 Then
                    sTmp = sTmp & sNPayTypeDscp2 & ":" & Format(nPayAmt4, gAmtFmt)
                End If

                EP_Put(pvCPrinter, hPort, sTmp)

                sTmp = ")"
                EP_Line(pvCPrinter, hPort, sTmp)

            End If

            If sCustNo <> "" Then
                ' A signature line with the customer number is printed only for the 複式 and 公司招待
                ' pay labels. The number is masked in the same way as in the header.
                If mvPayTypeDscp = "(" & _T("複式", "") & ")" Or mvPayTypeDscp = "(" & _T("公司招待", "") & ")" Then
                    If Len(sCustNo) >= 16 And sPayType <> "" Then
                        sTmp = " SIGN:[XXXX-XXXX-XXXX-" & RightFS(sCustNo, 4) & "] "
                    Else
                        sTmp = " SIGN:[" & sCustNo & "] "
                    End If
                    EP_Line(pvCPrinter, hPort, sTmp)
                End If


            End If


            ' A non-empty batch key adds a blank line before the slip remarks. mvSlipRemark is
            ' always printed, even when empty. Each further remark line is printed only when it
            ' has text, indented by two spaces.
            If gsBatchKey <> "" Then
                sTmp = ""
                EP_Line(pvCPrinter, hPort, sTmp)

            End If
            sTmp = mvSlipRemark
            EP_Line(pvCPrinter, hPort, sTmp)
            If mvSlipRemark1 <> "" Then
                sTmp = "  " & mvSlipRemark1
                EP_Line(pvCPrinter, hPort, sTmp)
            End If
            If mvSlipRemark2 <> "" Then
                sTmp = "  " & mvSlipRemark2
                EP_Line(pvCPrinter, hPort, sTmp)
            End If
            If mvSlipRemark3 <> "" Then
                sTmp = "  " & mvSlipRemark3
                EP_Line(pvCPrinter, hPort, sTmp)
            End If
            If mvSlipRemark4 <> "" Then
                sTmp = "  " & mvSlipRemark4
                EP_Line(pvCPrinter, hPort, sTmp)
            End If


            '切紙
            sTmp = FS & "S" & NUL & NUL
            sTmp = Chr(Len(sTmp) Mod 256) & Chr(Len(sTmp) \ 256) & sTmp
            EP_Put(pvCPrinter, hPort, sTmp)

            '吐出完成
            sTmp = GS & "VB" & NUL
            ' GS V with B selects the cut-with-feed form; the NUL adds no extra feed.
            EP_Put(pvCPrinter, hPort, sTmp)

            DoEvents()

            PrintCheck58mm = True
        End If
Finish:
        ' Every exit path, including errors and the early jumps, passes through here. Close errors
        ' are ignored, so the handler cannot loop back into itself.
        On Error Resume Next
        '關閉出單機連線
        EP_Close(pvCPrinter, hPort)

        Exit Function

ErrorHandler:
        ' The error is reported under this routine's name, and the port is then closed through
        ' Finish, leaving the result False.
        ErrorProc("frmTM88_PrintCheck58mm")
        GoTo Finish
        Resume Next
    End Function

End Class
