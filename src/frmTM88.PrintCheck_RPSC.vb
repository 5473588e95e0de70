' Prints one guest check to a receipt printer using ESC/POS control codes, looking the check up by
' number across several tables. The header comes from OCHECK, invoice numbers from INVOICE, item
' lines from ORDERI (or the table from ORDERH when ORDERI has no rows), member data from CUST and
' fallback prices from MenuItem. The output runs in a fixed order: title, shop header, check and
' cashier lines, item detail, complimentary items, totals, payment breakdown, remarks, then feed
' and cut. Form-level fields such as mvOrderPID, mvUserID, mvServID and mvPayTypeDscp are
' overwritten on each call, and the many ms/mv/gv "Y" flags choose which sections appear. Because
' Option Compare Text is set, string comparisons such as item types and flag values ignore case.
Option Compare Text

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' 列印單據
    ''' </summary>
    ''' <param name="pvCPrinter">Printer Name</param>
    ''' <param name="pvCheckNo">帳單號</param>
    Public Function PrintCheck_RPSC( _
              ByVal pvCPrinter As String _
            , ByVal pvCheckNo As String _
            , Optional ByVal pvChangeMsg As String = "" _
            , Optional ByVal pvRePrintFlag As String = "" _
            ) As Boolean
        Dim lvEP As IntPtr
        ' Any runtime error jumps to Label_Proc, which logs it and then falls through to
        ' LabelExit. EP_Close therefore runs on every exit path. The result stays False unless
        ' execution reaches the end of the printing sequence.
        On Error GoTo Label_Proc
        PrintCheck_RPSC = False

        Dim lvRS As FitsRS, lvRS2 As FitsRS, lvRS3 As FitsRS
        Dim lvMsg As String = ""
        Dim lvCP930Str As String = ""
        Dim lvChkStr As String
        Dim lvNumBig As String = ""
        ' The barcode text comes from the form field mvPrintCheckBarCode. It is split into
        ' lvPaymentId and lvMid near the end of the function.
        Dim lvBarcode As Object = mvPrintCheckBarCode
        Dim lvPaymentId As String, lvMid As String

        Dim lvTableNo As String
        Dim lvOrderPID As Object
        Dim lvCheckDate As Object
        Dim lvNoShowDate As Object
        Dim lvCheckNoShow As String
        Dim lvCheckDept As String
        Dim lvCheckSHand As Object
        Dim lvModify As Object

        Dim lvItemName As String
        Dim lvItemStr As Object
        Dim lvItemType As Object
        Dim lvPriceCap As String
        Dim lvPrice As Decimal
        Dim lvTypeNo As Object
        Dim lvQty As Decimal
        Dim lvAmt As Decimal
        Dim lvSpaceLen As Object
        Dim lvMainSubTotal As Object
        Dim lvPay1 As Object, lvPay2 As Object, lvPay3 As Object, lvPay4 As Object
        Dim lvMainPayType As Object

        Dim lvSellAmt As Object
        Dim lvMainPayTypeDscp As String
        Dim lvMainPay1TypeDscp As String
        Dim lvMainPay2TypeDscp As String
        Dim lvMainPay3TypeDscp As String
        Dim lvMainPay4TypeDscp As String

        Dim lvInvNo As String
        Dim lvCardType As String
        Dim lvHead0 As String, lvHead1 As String, lvHead2 As String, lvHead3 As String
        Dim lvTmp As Object
        Dim lvRemarkZero As Object
        Dim lvRemarkZeroAmt As Object
        Dim lvDiscAmt As Decimal
        Dim lvTaxAmt As Decimal, lvServAmt As Decimal, lvOrderAmt As Decimal
        Dim lvDeductAmt As Object
        Dim lvCustNO As Object
        Dim lvCustVIPNo As Object
        Dim lvCusBonusAmt As Integer
        Dim lvConRemark As String
        Dim lvNumCust As Integer
        Dim lvProductAmt As Object
        Dim LvServRemark As Object
        Dim lvPriceRemark As String
        Dim lvCheckItemQty As Object
        Dim lvCheckDeductAmt As Object
        Dim lvChangeMsg As Object

        ' The reprint marker is appended verbatim after the pay-type description on the
        ' check-number line. An empty flag adds nothing.
        If pvRePrintFlag = "" Then lvModify = "" Else lvModify = pvRePrintFlag
        ' If the printer cannot be opened, a message naming the printer is shown and the function
        ' returns False through LabelExit. LabelExit still calls EP_Close, under Resume Next.
        If Not bmBase.EP_Open(pvCPrinter, lvEP, 9600, 0) Then
            lvMsg = bmBase._T("出單機連線錯誤", "") & ":" & pvCPrinter
            frmMsg.ShowMsg(lvMsg, "", False)
            GoTo LabelExit
        End If

        lvChkStr = ""
        If pvRePrintFlag = "" Then lvModify = "" Else lvModify = pvRePrintFlag
        DoEvents()

        ' ESC @ is the ESC/POS initialize command, so print modes and alignment left over from an
        ' earlier job don't carry into this check.
        lvCP930Str = "" & ESC & "@"
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)
        DoEvents()

        lvCP930Str = ESC & "a" & Chr(0) '靠左
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        ' The OCHECK header row is required. When it is missing, the function exits False after
        ' the printer has been initialized but before any text is printed.
        vSQL = "SELECT *"
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " ORDER BY CheckNo"

        lvRS = goFC.Execute(vSQL, 0)
        If lvRS.EOF Then GoTo LabelExit
        ' Numeric columns go through Val on "" & value, so a blank or null column becomes 0
        ' instead of raising an error.
        lvCheckDate = "" & lvRS.Item("CheckDate")
        lvSellAmt = Val("" & lvRS.Item("CheckAmt"))
        lvNoShowDate = "" & lvRS.Item("BillTime")
        lvServAmt = Val("" & lvRS.Item("Service"))
        lvOrderAmt = Val("" & lvRS.Item("OrderAmt"))
        lvTaxAmt = Val("" & lvRS.Item("Tax"))
        lvDiscAmt = Val("" & lvRS.Item("Discount"))
        lvDeductAmt = Val("" & lvRS.Item("DeductAmt"))
        ' These are form-level fields overwritten with this check's values. mvUserID is what the
        ' cashier line prints further down.
        mvServID = "" & lvRS.Item("ServID")
        mvUserID = "" & lvRS.Item("UserID")
        lvConRemark = "" & lvRS.Item("Remark")
        ' The customer count feeds the print-time line, where a value below 1 suppresses the
        ' count.
        lvNumCust = ValFS("" & lvRS.Item("CustTotal"))
        lvCustNO = "" & lvRS.Item("CustNO")
        ' CashAmt is the cash part of the payment. It decides whether "+cash" is added to the
        ' pay-type label and whether a mixed-payment breakdown is printed.
        lvMainSubTotal = Val("" & lvRS.Item("CashAmt")) '主營業金額
        lvPay1 = Val("" & lvRS.Item("PayAmt1"))
        lvPay2 = Val("" & lvRS.Item("PayAmt2"))
        lvPay3 = Val("" & lvRS.Item("PayAmt3"))
        lvPay4 = Val("" & lvRS.Item("PayAmt4"))
        lvCustVIPNo = "" & lvRS.Item("VIPNo")
        lvCusBonusAmt = 0
        lvMainPayType = "" & lvRS.Item("PayType")
        lvMainPayTypeDscp = ""
        ' With no PayType, the label depends on the check amount: for example, CheckAmt 250 gives
        ' "(現收)" and CheckAmt 0 gives "(結帳)". With a PayType, a failed code lookup gives "(複式)". A
        ' successful lookup gives "(description+現金)" when CashAmt is above 0, otherwise just
        ' "(description)".
        If lvMainPayType = "" Then
            lvMainPayTypeDscp = _T("現收", "")
            If lvSellAmt > 0 Then
                mvPayTypeDscp = "(" & _T("現收", "") & ")"
            Else
                mvPayTypeDscp = "(" & _T("結帳", "") & ")"
            End If
        Else
            If Not GetCodeDscp("PayType", lvMainPayType, lvMainPayTypeDscp, "", Nothing) Then
                mvPayTypeDscp = "(" & _T("複式", "") & ")"
            Else
                If lvMainSubTotal > 0 Then
                    mvPayTypeDscp = "(" & lvMainPayTypeDscp & "+" & _T("現金", "") & ")"
                Else
                    mvPayTypeDscp = "(" & lvMainPayTypeDscp & ")"
                End If
            End If
        End If
        lvInvNo = "" : lvCardType = ""
        ' Invoice numbers are looked up only when BillTime is set and msPrintCheckInvNo is "Y".
        ' The same pair of conditions later decides whether the invoice line prints.
        If lvNoShowDate <> "" _
        And msPrintCheckInvNo = "Y" Then
            vSQL = "Select * From INVOICE "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & "   AND DelMark = '' "
            vSQL = vSQL & " ORDER BY InvNo"
            lvRS2 = goFC.Execute(vSQL, 0)
            ' Non-deleted invoices are joined in InvNo order with "/". For example, two rows give
            ' "first/second", and their card types are joined the same way.
            While Not lvRS2.EOF
                If lvInvNo = "" Then
                    lvInvNo = "" & lvRS2("InvNo")
                    lvCardType = "" & lvRS2("CardType")
                Else
                    lvInvNo = lvInvNo & "/" & lvRS2("InvNo")
                    lvCardType = lvCardType & "/" & lvRS2("CardType")
                End If
                lvRS2.MoveNext()
            End While
        End If
        ' Card types are appended only when the main pay type resolved to the credit-card caption
        ' and gvInputCardType is "Y".
        If lvMainPayTypeDscp = _T("信用卡", "") Then
            If gvInputCardType = "Y" Then
                mvPayTypeDscp = mvPayTypeDscp & "" & lvCardType
            End If
        End If

        lvCheckDept = "" : lvCheckNoShow = "" : lvTableNo = ""
        ' In sort mode, identical item rows are merged: two rows of the same item, each with
        ' quantity 1 and amount 50, print as one line with quantity 2 and amount 100. The grouped
        ' query has no Remark column, which is why remarks are re-queried per line in sort mode.
        If msPrintCheckSort = "Y" Then
            vSQL = "SELECT i.OrderPID, i.TblName, i.TblSeq, i.TypeNo "
            vSQL = vSQL & "   , i.ItemType, i.ItemName "
            vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
            vSQL = vSQL & "   , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
            ' Rows with a nonzero price but zero amount are excluded here. They are printed
            ' afterwards by the complementary complimentary-item query.
            vSQL = vSQL & "   AND Not (i.Price <> 0 AND i.Amt = 0 ) "
            vSQL = vSQL & " GROUP BY i.OrderPID, i.TblName, i.TblSeq "
            vSQL = vSQL & "   , i.TypeNo, i.ItemName"
            vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
            vSQL = vSQL & " ORDER BY i.OrderPID, i.TblName, i.TblSeq, i.TypeNo, i.ItemName  "
        Else
            vSQL = "SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        End If
        ' The first row is only read, not advanced past, so the detail loop below still starts at
        ' it. Seeding mvOrderPID with its order ID means the merged-table marker prints only when
        ' a later row belongs to a different order.
        lvRS2 = goFC.Execute(vSQL, 0)
        If Not lvRS2.EOF Then
            lvOrderPID = "" & lvRS2("OrderPID")
            lvCheckDept = "" & lvRS2("TblName")
            lvCheckNoShow = "" & lvRS2("TblSeq")
            mvOrderPID = lvOrderPID
        Else
            ' When ORDERI has no rows for the check, only the table name and sequence are taken
            ' from ORDERH, and mvOrderPID keeps its previous value.
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by OrderPID "
            lvRS3 = goFC.Execute(vSQL, 0)
            If Not lvRS3.EOF Then
                lvOrderPID = "" & lvRS3("OrderPID")
                lvCheckDept = "" & lvRS3("TblName")
                lvCheckNoShow = "" & lvRS3("TblSeq")
            End If
        End If
        ' The short check number is built differently depending on the 7th character. With a "-"
        ' there, "123456-789" becomes "123456-C89". Otherwise, "1234567890" becomes
        ' "12345678-C90".
        If mvPrintCheckNoTime = "Y" _
            Or gvHideTimeMark = "P" _
            Then
            If Mid(pvCheckNo, 7, 1) = "-" Then
                lvCheckSHand = LeftFS(pvCheckNo, 7) & "C" _
                & Mid(pvCheckNo, 9)
            Else
                lvCheckSHand = LeftFS(pvCheckNo, 8) & "-C" _
                & RightFS(pvCheckNo, 2)
            End If
        Else
            lvCheckSHand = pvCheckNo
        End If
        ' This replaces the short number with the bill time formatted by the "hhmm" pattern,
        ' followed by the last character of the number built above.
        If mvPrintCheckNoCheckNo = "Y" Then
            lvCheckSHand = Format(lvNoShowDate, "hhmm") & RightFS(lvCheckSHand, 1)
        End If
        ' The ESC ! and FS ! print modes set here apply only to the title line. They are reset to
        ' Chr(0) right after it.
        lvCP930Str = "" & ESC & "!" & "0"
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        lvCP930Str = "" & FS & "!" & Chr(12)
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        lvCP930Str = ESC & "a" & Chr(1) '置中
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        ' No title is printed when mvPrintCheckNoTblName is "Y". If msPrintNoSeqNo is "Y", the
        ' title shows only the table name; otherwise it shows the table name and sequence joined
        ' by "-".
        If mvPrintCheckNoTblName = "Y" Then
        ElseIf msPrintNoSeqNo = "Y" Then
            lvCP930Str = "[" & _T("帳單", "") & "] " & lvCheckDept & vbCrLf
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        Else
            lvCP930Str = "[" & _T("帳單", "") & "] " & lvCheckDept & "-" & lvCheckNoShow & vbCrLf
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If

        lvCP930Str = ESC & "!" & Chr(0)
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        lvCP930Str = FS & "!" & Chr(0)
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        lvCP930Str = ESC & "a" & Chr(0) '靠左
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        Call EscSetSpace(lvEP)
        lvHead0 = "" : lvHead1 = "" : lvHead2 = "" : lvHead3 = ""
        ' The flag is forced to "Y", so the shop header block below runs on every call.
        msPrintCheckInvHead = "Y"
        If msPrintCheckInvHead = "Y" Then
            ' Each header line is read from the InvHead0 to InvHead3 parameters and upper-cased
            ' only when the read succeeds. Otherwise it stays empty.
            If goFC.GetParamValue("InvHead0", lvHead0) Then
                lvHead0 = UCase(lvHead0)
            End If
            If goFC.GetParamValue("InvHead1", lvHead1) Then
                lvHead1 = UCase(lvHead1)
            End If
            If goFC.GetParamValue("InvHead2", lvHead2) Then
                lvHead2 = UCase(lvHead2)
            End If
            If goFC.GetParamValue("InvHead3", lvHead3) Then
                lvHead3 = UCase(lvHead3)
            End If
            lvCP930Str = "" & ESC & "a" & Chr(1) '置中
            Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)
            lvCP930Str = "" & lvHead0
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

            If lvHead1 <> "" Then
                lvCP930Str = lvHead1
                Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
            End If
            If lvHead2 <> "" Then
                lvCP930Str = lvHead2
                Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
            End If
            ' The concatenation binds before the comparison, so the third header line is dropped
            ' whenever both the first and second lines are empty.
            If lvHead1 & lvHead2 = "" _
            Then lvHead3 = ""
            If lvHead3 <> "" Then
                lvCP930Str = lvHead3
                Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
            End If

            lvCP930Str = ESC & "a" & Chr(0) '靠左
            Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        End If
        ' When msPrintCheckNoNo is "Y", the check number is left out and only the pay-type label
        ' and reprint marker print.
        If msPrintCheckNoNo <> "Y" Then
            lvCP930Str = "" & _T("單號", "") & ": " & lvCheckSHand & " " _
                & mvPayTypeDscp & "" & lvModify
        Else
            lvCP930Str = "" & " " & mvPayTypeDscp & "" _
                & lvModify
        End If
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

        If lvCustNO <> "" Then
            ' Customer numbers of 16 or more characters on a check with a pay type are masked to
            ' their last four characters. For example, one ending in 4321 prints as
            ' [XXXX-XXXX-XXXX-4321].
            If Len(lvCustNO) >= 16 And lvMainPayType <> "" Then
                lvCP930Str = "[XXXX-XXXX-XXXX-" & RightFS(lvCustNO, 4) & "]"
            Else
                lvCP930Str = "[" & lvCustNO & "]"
            End If
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If

        lvCP930Str = _T("收銀", "") & ": " & FixLenLeft(mvUserID, 6)
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

        ' The print time uses the current clock, not the check date. The customer count is added
        ' only when it is at least 1.
        If Val(lvNumCust) < 1 Then
            lvCP930Str = _T("印單", "") & ": " & bmBK3.gOPDate & "  " & Format(Now(), "HH:mm")
        Else
            lvCP930Str = _T("印單", "") & ": " & bmBK3.gOPDate & "  " & Format(Now(), "HH:mm") _
                      & "   " & _T("客數", "") & ":" & lvNumCust
        End If
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

        ' The member line defaults to the VIP number alone. The name, points and bonus balance
        ' come from CUST only when msPrintCheckVipName is "Y" and the customer exists.
        If lvCustVIPNo <> "" Then
            lvCP930Str = _T("會員編號", "") & ": " & lvCustVIPNo & ""
            If msPrintCheckVipName = "Y" Then
                vSQL = "select CustNo, CustName, TBonusAmt, TPoint "
                vSQL = vSQL & " From CUST "
                vSQL = vSQL & " Where CustNo = " & QuotStr(lvCustVIPNo, False)
                ' lvRS is reused for the CUST lookup. Every OCHECK value needed later was already
                ' copied into locals above.
                lvRS = goFC.Execute(vSQL, 0)
                If Not lvRS.EOF Then
                    If Val(bmBK3.gdVIPPointRate) > 0 Then
                        lvCP930Str = _T("會員", "") & ": " & lvRS("CustName") & "(" & lvCustVIPNo & ")" & " " _
                              & _T("點數", "") & ":" & lvRS("TPoint")
                    Else
                        lvCP930Str = _T("會員", "") & ": " & lvRS("CustName") & "(" & lvCustVIPNo & ")"
                    End If
                    ' lvCusBonusAmt is filled only here. In every other case, the balance lines
                    ' printed after the totals show 0.
                    lvCusBonusAmt = Val("" & lvRS("TBonusAmt"))
                End If
            End If
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        If lvNoShowDate <> "" _
        And msPrintCheckInvNo = "Y" Then
            lvCP930Str = _T("發票號碼", "") & ": " & lvInvNo
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If

        lvCP930Str = "" & ESC & "!" & Chr(0)
        ' A two-byte length is prepended, low byte first. For the three-character ESC ! Chr(0)
        ' command this gives Chr(3) & Chr(0), followed by the command itself.
        lvCP930Str = Chr(Len(lvCP930Str) Mod 256) & Chr(Len(lvCP930Str) \ 256) & lvCP930Str
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)
        '-----小票帳單明細
        lvCP930Str = "--------------------------------------"
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

        lvCP930Str = " " & _T("品名", "") & " x " & _T("數量", "") & "             單價    " & _T("金額", "")
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

        lvCP930Str = "--------------------------------------"
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

        ' The optional item-line print mode is chosen by a value read with GetSetting. It stays
        ' active until it is reset after the complimentary-item section.
        lvNumBig = GetSetting("AP7", "KP", "EscP_DH", "")
        If lvNumBig = "Y" Then
            lvCP930Str = "" & ESC & "!" & Chr(16)
            Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

            lvCP930Str = "" & FS & "!" & Chr(8)
            Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

            Call EscSetSpace(lvEP)
        End If
        ' lvCheckItemQty is the item count for the optional total line. lvCheckDeductAmt collects
        ' negative-price lines that are either folded into the totals or shown as a separate
        ' deduction.
        lvCheckItemQty = 0
        lvCheckDeductAmt = 0
        lvSpaceLen = 0
        While Not lvRS2.EOF
            lvItemName = "" & lvRS2("ItemName")
            lvItemType = "" & lvRS2("ItemType")
            lvPriceCap = "" & lvRS2("PriceCap")
            lvPrice = ValFS("" & lvRS2("Price"))
            lvTypeNo = Val("" & lvRS2("TypeNo"))
            lvQty = Val("" & lvRS2("Qty"))
            lvAmt = ValFS("" & lvRS2("Amt"))
            lvOrderPID = "" & lvRS2("OrderPID")
            LvServRemark = "" & lvRS2("RefKPType")
            lvRemarkZero = "" & lvRS2("ServType")
            ' When the item name already ends in ")", a price caption of "例" or "小" is blanked, so
            ' neither is added after the name.
            If RightFS(lvItemName, 1) = ")" Then
                Select Case lvPriceCap
                    Case _T("例", ""), _T("小", "")
                        lvPriceCap = ""
                End Select
            End If

            lvItemStr = lvItemName
            ' The service-type tag is appended in brackets unless mvChkNoServType is "Y" or the
            ' first two characters of the table name match one of the three caption cases listed.
            If lvRemarkZero <> "" Then
                If mvChkNoServType <> "Y" Then
                    Select Case LeftFS(lvCheckDept, 2)
                        Case _T("外賣", ""), _T("外帶", "")
                        Case _T("外送", "")
                        Case Else
                            lvItemStr = lvItemStr & "[" & lvRemarkZero & "]"
                    End Select
                End If
            End If
            '列印品項狀態
            If lvTypeNo >= 100 Or lvItemType = "ND" Then
                ' This marker is reached for a TypeNo of 100 or more, or an ItemType of ND.
                lvItemStr = lvItemStr & "*ND"
            End If
            ' When a row belongs to a different order than the previous one, a merged-table marker
            ' with the new order ID is printed and one line is fed. This happens before the
            ' zero-quantity check, so the marker appears even if that row is then skipped.
            If lvOrderPID <> mvOrderPID Then
                lvCP930Str = " ." & _T("併單桌", "") & ":" & lvOrderPID & "."
                lvCP930Str = Chr(Len(lvCP930Str) Mod 256) & Chr(Len(lvCP930Str) \ 256) & lvCP930Str
                Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

                lvCP930Str = "" & ESC & "d" & Chr(1)
                lvCP930Str = Chr(Len(lvCP930Str) Mod 256) & Chr(Len(lvCP930Str) \ 256) & lvCP930Str
                Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

                mvOrderPID = lvOrderPID
            End If
            ' Zero-quantity rows print nothing and add nothing to any counter.
            If lvQty = 0 Then GoTo LOOP_DETAIL_NEXT

            Select Case lvItemType
                Case "S1", "SN"
                    ' When a zero-price item has a positive numeric MenuItem.Remark, that value
                    ' becomes its price. For example, a remark of 30 with quantity 2 gives price
                    ' 30 and amount 60.
                    If msPrintCheckSkip = "Y" And lvPrice = 0 Then
                        lvRemarkZeroAmt = 0
                        vSQL = "Select Remark From MenuItem"
                        vSQL = vSQL & " Where ItemName = " & QuotStr(lvItemName, False)
                        vSQL = vSQL & "   And TypeNo = " & Val(lvTypeNo)
                        lvRS3 = goFC.Execute(vSQL, 0)
                        If Not lvRS3.EOF Then
                            lvRemarkZeroAmt = Val("" & lvRS3("Remark"))
                            If lvRemarkZeroAmt > 0 Then
                                lvPrice = lvRemarkZeroAmt
                                lvAmt = lvPrice * lvQty
                            End If
                        End If
                    End If
                ' With the skip flag, these items are dropped when their amount is 0, or when they
                ' have a positive price and a name starting with "^". Items that remain are
                ' indented with " -" and counted.
                Case "S2", "S3", "SX" '退小單
                    If msPrintCheckSkip = "Y" Then
                        If Val(lvAmt) = 0 Then GoTo LOOP_DETAIL_NEXT
                        If lvPrice > 0 And LeftFS(lvItemName, 1) = "^" Then
                            GoTo LOOP_DETAIL_NEXT
                        End If
                    End If
                    lvItemStr = " -" & lvItemStr
                    lvCheckItemQty = lvCheckItemQty + lvQty
                ' These items print in parentheses and never add to the item count. With the skip
                ' flag, zero-amount ones are dropped entirely.
                Case "A1", "T1", "AN", "TN" '選項不裝入字串內,公司招待
                    If msPrintCheckSkip = "Y" _
                    And Val(lvAmt) = 0 _
                    Then GoTo LOOP_DETAIL_NEXT
                    lvItemStr = " (" & lvItemStr & ")"
                ' NT rows add their amount to lvSpaceLen and their quantity to the item count.
                ' Every other type not listed above only adds to the count.
                Case "NT"
                    lvSpaceLen = lvSpaceLen + lvAmt
                    lvCheckItemQty = lvCheckItemQty + lvQty
                Case Else
                    lvCheckItemQty = lvCheckItemQty + lvQty
            End Select
            lvPriceRemark = ""
            ' Negative-price lines are deduction candidates. Types IA, NS, SN and SX, and names
            ' equal to the "支出" caption, are printed but never added to lvCheckDeductAmt.
            If lvPrice < 0 Then '收入
                If mvChkNoDeductDetail = "Y" Then
                    ' When mvChkNoDeductDetail is "Y", a line with no RefKPType whose name doesn't
                    ' start with the "支出" caption is added to the deduction and not printed.
                    If LvServRemark = "" _
                    And LeftFS(lvItemName, 2) <> _T("支出", "") _
                    Then
                        lvCheckDeductAmt = lvCheckDeductAmt + Val(lvAmt)
                        GoTo LOOP_DETAIL_NEXT
                    End If
                End If
                ' In sort mode the line is a group, so its individual ORDERI rows are fetched
                ' again. Their amounts are summed into the deduction and their remarks
                ' concatenated in order-time order.
                If msPrintCheckSort = "Y" Then
                    vSQL = "Select Remark, Amt "
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                    vSQL = vSQL & "   AND OrderPID = " & QuotStr(lvOrderPID, False)
                    vSQL = vSQL & "   AND ItemName = " & QuotStr(lvItemName, False)
                    vSQL = vSQL & "   AND Price = " & Val(lvPrice)
                    vSQL = vSQL & " order by OrderTime"
                    lvRS3 = goFC.Execute(vSQL, 0)
                    While Not lvRS3.EOF
                        '入帳不抵扣應收
                        If lvItemName <> _T("支出", "") Then
                            Select Case lvItemType
                                Case "IA", "NS", "SN", "SX"
                                Case Else
                                    lvCheckDeductAmt = lvCheckDeductAmt + Val("" & lvRS3("Amt"))
                            End Select
                        End If
                        lvPriceRemark = lvPriceRemark & lvRS3("Remark")
                        lvRS3.MoveNext()
                    End While
                Else
                    '入帳不抵扣應收
                    If lvItemName <> _T("支出", "") Then
                        Select Case lvItemType
                            Case "IA", "NS", "SN", "SX"
                            Case Else
                                lvCheckDeductAmt = lvCheckDeductAmt + lvAmt
                        End Select
                    End If
                    ' Unsorted rows come from SELECT *, so the remark is read directly from the
                    ' current row.
                    lvPriceRemark = "" & lvRS2("Remark")
                End If
                If lvPriceRemark <> "" Then
                    lvItemStr = lvItemStr & "[" & lvPriceRemark & "]"
                End If
            Else
                ' Remarks for non-negative prices are shown only when msPrintCheckItemRemark is
                ' "Y". In sort mode they are gathered the same way as deduction remarks.
                If msPrintCheckItemRemark = "Y" Then
                    If msPrintCheckSort = "Y" Then
                        vSQL = "Select Remark, Amt "
                        vSQL = vSQL & " From ORDERI"
                        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                        vSQL = vSQL & "   AND OrderPID = " & QuotStr(lvOrderPID, False)
                        vSQL = vSQL & "   AND ItemName = " & QuotStr(lvItemName, False)
                        vSQL = vSQL & "   AND Price = " & Val(lvPrice)
                        vSQL = vSQL & " order by OrderTime"
                        lvRS3 = goFC.Execute(vSQL, 0)
                        While Not lvRS3.EOF
                            lvPriceRemark = lvPriceRemark & lvRS3("Remark")
                            lvRS3.MoveNext()
                        End While
                    Else
                        lvPriceRemark = "" & lvRS2("Remark")
                    End If
                    If (lvPriceRemark) <> "" Then
                        lvItemStr = lvItemStr & "[" & lvPriceRemark & "]"
                    End If
                End If
            End If
            lvTmp = ""
            ' This complimentary layout applies only to unsorted mode, because the sorted query
            ' already excludes these rows. For example, price 80 and quantity 2 prints "x2(160)",
            ' or just "x2" when mvPrintCheckNoFreeAmt is "Y".
            If lvPrice <> 0 And lvAmt = 0 And lvQty <> 0 Then
                lvProductAmt = lvQty * lvPrice
                lvTmp = ""
                If lvPriceCap = "" Then
                    lvTmp = lvTmp & lvItemName
                Else
                    lvTmp = lvTmp & lvItemName & "-" & lvPriceCap
                End If
                If mvPrintCheckNoFreeAmt = "Y" Then
                    lvTmp = lvTmp & " x" & lvQty
                Else
                    lvTmp = lvTmp & " x" & lvQty & "(" & lvProductAmt & ")"
                End If
                ' The text is padded to 32 columns, then a space and the "招待" caption
                ' right-aligned in 5, giving a 38-column row.
                If LenB(lvTmp) <= 32 Then
                    lvCP930Str = FixLenLeft(lvTmp, 32)
                    lvCP930Str = lvCP930Str & " " & FixLenRight(_T("招待", ""), 5)
                    Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
                Else
                    lvCP930Str = FixLenLeft(lvTmp, 32)
                    lvCP930Str = lvCP930Str & " " & FixLenRight(_T("招待", ""), 5)
                    Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
                End If
            Else
                ' Only the "時價" caption shows the actual price in parentheses. Any other price
                ' caption is appended after a "-".
                If lvPriceCap = "" Then
                    lvTmp = lvTmp & lvItemStr
                Else
                    If lvPriceCap = _T("時價", "") Then
                        lvTmp = lvTmp & lvItemStr & "(" & lvPrice & ")"
                    Else
                        lvTmp = lvTmp & lvItemStr _
                        & "-" & lvPriceCap
                    End If
                End If
                lvTmp = lvTmp & " x" & lvQty
                ' The normal row is 24 columns of name and quantity, then a space, the price in 5
                ' columns, a space, and the amount in 7, for 38 columns in total.
                If LenB(lvTmp) <= 24 Then
                    lvCP930Str = FixLenLeft(lvTmp, 24)
                    lvCP930Str = lvCP930Str & " " & FixLenRight(FormatFS(lvPrice, gAmtFmt), 5)
                    lvCP930Str = lvCP930Str & " " & FixLenRight(FormatFS(lvAmt, gAmtFmt), 7)
                    Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
                Else
                    ' Text longer than 24 columns gets a line of its own. Price and amount follow
                    ' on the next line, indented 24 spaces so the columns still line up.
                    lvCP930Str = lvTmp
                    Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
                    lvCP930Str = Space(24)
                    lvCP930Str = lvCP930Str & " " & FixLenRight(FormatFS(lvPrice, gAmtFmt), 5)
                    lvCP930Str = lvCP930Str & " " & FixLenRight(FormatFS(lvAmt, gAmtFmt), 7)
                    Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
                End If
            End If
' Every skipped row jumps here, so the recordset always advances and the loop cannot stall.
LOOP_DETAIL_NEXT:
            lvRS2.MoveNext()
        End While
        ' In sort mode, complimentary items are printed after all other lines as a group. They use
        ' the complementary filter of the main query, so no row prints twice.
        If msPrintCheckSort = "Y" Then
            vSQL = "SELECT i.OrderPID "
            vSQL = vSQL & "   , i.ItemName"
            vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
            vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "
            vSQL = vSQL & " GROUP BY i.OrderPID"
            vSQL = vSQL & "   , i.ItemName"
            vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
            vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType"
            lvRS2 = goFC.Execute(vSQL, 0)
            While Not lvRS2.EOF
                lvItemName = "" & lvRS2("ItemName")
                lvPriceCap = "" & lvRS2("PriceCap")
                lvQty = Val("" & lvRS2("Qty"))
                lvPrice = Val("" & lvRS2("Price"))
                lvProductAmt = lvQty * lvPrice
                If lvQty = 0 Then GoTo LOOP_DETAIL_FOCIVE
                lvTmp = ""
                If lvPriceCap = "" Then
                    lvTmp = lvTmp & lvItemName
                Else
                    lvTmp = lvTmp & lvItemName & "-" & lvPriceCap
                End If
                If mvPrintCheckNoFreeAmt = "Y" Then
                    lvTmp = lvTmp & " x" & lvQty
                Else
                    lvTmp = lvTmp & " x" & lvQty & "(" & lvProductAmt & ")"
                End If
                If LenB(lvTmp) <= 32 Then
                    lvCP930Str = FixLenLeft(lvTmp, 32)
                    lvCP930Str = lvCP930Str & " " & FixLenRight(_T("招待", ""), 5)
                    Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
                Else
                    lvCP930Str = FixLenLeft(lvTmp, 32)
                    lvCP930Str = lvCP930Str & " " & FixLenRight(_T("招待", ""), 5)
                    Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
                End If
LOOP_DETAIL_FOCIVE:
                lvRS2.MoveNext()
            End While
        End If

        ' Both print modes are reset, so the totals start in normal mode whether or not the
        ' item-line mode was switched on.
        lvCP930Str = "" & ESC & "!" & Chr(0)
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        lvCP930Str = "" & FS & "!" & Chr(0)
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        lvCP930Str = "--------------------------------------"
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

        ' The item count excludes option-type items and every row that was skipped.
        If GetSetting("AP7", "WS", "chkCountItem") = "Y" Then
            lvCP930Str = "                  <" & _T("合計", "") & ": " & lvCheckItemQty & _T("份", "") & ">"
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If

        ' The deduction is subtracted from OrderAmt. With OrderAmt 500 and deductions totalling
        ' -50, the line shows 550 and the deduction line below shows -50.
        If lvCheckDeductAmt <> 0 Then
            lvCP930Str = _T("消費額", "") & ": " _
                         & FixLenRight(Format(lvOrderAmt - lvCheckDeductAmt, gAmtFmt), 8) & _T("元", "")
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        Else
            lvCP930Str = _T("消費額", "") & ": " _
                         & FixLenRight(Format(lvOrderAmt, gAmtFmt), 8) & _T("元", "")
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        If Val(lvServAmt) > 0 Then
            lvCP930Str = FixLenRight(Format(lvServAmt, gAmtFmt), 8) & _T("元", "")
            lvCP930Str = _T("服務費", "") & ": " & lvCP930Str
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        If lvCheckDeductAmt <> 0 Then
            lvCP930Str = _T("抵扣額", "") & ": " & FixLenRight(Format(lvCheckDeductAmt, gAmtFmt), 8) & _T("元", "")
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        ' A positive discount prints as a negative amount. The check remark is appended in angle
        ' brackets unless chkNoDiscountNote is "Y" or the remark is empty.
        If Val(lvDiscAmt) > 0 Then
            If GetSetting("AP7", "KP", "chkNoDiscountNote") = "Y" Then
                lvCP930Str = FixLenRight("-" & Format(lvDiscAmt, gAmtFmt), 8) & _T("元", "") & " "
                lvCP930Str = _T("折扣額", "") & ": " & lvCP930Str
            Else
                If lvConRemark = "" Then
                    lvCP930Str = FixLenRight("-" & Format(lvDiscAmt, gAmtFmt), 8) & _T("元", "") & " "
                Else
                    lvCP930Str = FixLenRight("-" & Format(lvDiscAmt, gAmtFmt), 8) & _T("元", "") _
                         & "  <" & lvConRemark & ">"
                End If
                lvCP930Str = "折扣額: " & lvCP930Str
            End If
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        '會員調價顯示
        If Val(lvDiscAmt) < 0 Then
            ' A negative discount is shown as a member price adjustment with its sign flipped, so
            ' -20 prints as 20.
            lvCP930Str = FixLenRight("" & Format(lvDiscAmt * -1, gAmtFmt), 7) & _T("元", "") & " "
            lvCP930Str = _T("會員調價", "") & ": " & lvCP930Str
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        If Val(lvTaxAmt) > 0 Then
            lvCP930Str = FixLenRight(Format(lvTaxAmt, gAmtFmt), 8) & _T("元", "") & " "
            lvCP930Str = mvTaxCap & ":" & lvCP930Str
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        '離場回饋顯示
        If Val(lvDeductAmt) <> 0 Then
            ' DeductAmt uses a fixed "#,##0" format, not gAmtFmt. The bonus balance is appended
            ' only when gvCustCheckType is "4".
            lvCP930Str = FixLenRight(Format(lvDeductAmt, "#,##0"), 8) & _T("元", "") & " "
            lvCP930Str = gvDeductAmtCap + ": " + lvCP930Str
            If gvCustCheckType = "4" Then
                lvCP930Str = lvCP930Str & ", " & _T("餘額", "") _
                    & ": " & Format(lvCusBonusAmt, "#,##0")
            End If
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        ' A top-up check, recognised by its table name, shows the balance after the top-up when
        ' gvCustCheckType is "4".
        If lvCheckDept = _T("會員加值", "") Then
            If gvCustCheckType = "4" Then
                lvCP930Str = _T("加值後餘額", "") & ": " & Format(lvCusBonusAmt, "#,##0")
                Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
            End If
        End If
        lvCP930Str = ""
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        ' The grand total is printed in the same print modes as the title, using length-prefixed
        ' commands, and is then reset.
        lvCP930Str = "" & ESC & "!" & "0"
        lvCP930Str = Chr(Len(lvCP930Str) Mod 256) & Chr(Len(lvCP930Str) \ 256) & lvCP930Str
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)
        lvCP930Str = "" & FS & "!" & Chr(12)
        lvCP930Str = Chr(Len(lvCP930Str) Mod 256) & Chr(Len(lvCP930Str) \ 256) & lvCP930Str
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)
        lvCP930Str = _T("總金額", "") & ":" & Format(lvSellAmt, gAmtFmt) & _T("元", "")
        lvCP930Str = FixLenRight(lvCP930Str, PASSTHROUGH)
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

        lvCP930Str = "" & ESC & "!" & Chr(0)
        lvCP930Str = Chr(Len(lvCP930Str) Mod 256) & Chr(Len(lvCP930Str) \ 256) & lvCP930Str
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        lvCP930Str = "" & FS & "!" & Chr(0)
        lvCP930Str = Chr(Len(lvCP930Str) Mod 256) & Chr(Len(lvCP930Str) \ 256) & lvCP930Str
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        ' The change message is sent with EP_Put, not EP_Line, so no line ending is added after
        ' it. The blank lines that follow end it.
        If msPrintCheckChange = "Y" Then
            If pvChangeMsg = "" Then lvChangeMsg = "" Else lvChangeMsg = pvChangeMsg
            If lvChangeMsg <> "" Then
                lvCP930Str = ""
                Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

                lvCP930Str = lvChangeMsg
                Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)
            End If
        End If

        lvCP930Str = ""
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

        ' From the barcode text, the first three characters become the payment ID and everything
        ' from the fifth character on becomes lvMid. The fourth character is dropped.
        lvPaymentId = "" : lvMid = ""
        If lvBarcode <> "" Then
            lvPaymentId = Mid(lvBarcode, 1, 3)
            lvMid = Mid(lvBarcode, 5)
        End If

        lvCP930Str = ""
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

        lvMainPay1TypeDscp = "" : lvMainPay2TypeDscp = "" : lvMainPay3TypeDscp = "" : lvMainPay4TypeDscp = ""
        lvCP930Str = ""
        ' PayType "X" always prints the breakdown. Any other non-empty PayType prints it only when
        ' there is a cash portion.
        If lvMainPayType = "X" Then
            ' getMainPayType fills the four payment descriptions used as labels.
            getMainPayType(lvMainPay1TypeDscp, lvMainPay2TypeDscp, lvMainPay3TypeDscp, lvMainPay4TypeDscp)
            lvCP930Str = "  ("
            Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)
            lvCP930Str = ""

            ' Cash is listed whenever it is nonzero. Each of the four other payments is listed
            ' only when it is above 0.
            If lvMainSubTotal <> 0 Then
                lvCP930Str = lvCP930Str & _T("現金", "") & ":" & Format(lvMainSubTotal, gAmtFmt) & " "
            End If
            If lvPay1 > 0 Then
                lvCP930Str = lvCP930Str & lvMainPay1TypeDscp & ":" & Format(lvPay1, gAmtFmt) & " "
            End If
            If lvPay2 > 0 Then
                lvCP930Str = lvCP930Str & lvMainPay2TypeDscp & ":" & Format(lvPay2, gAmtFmt) & " "
            End If
            If lvPay3 > 0 Then
                lvCP930Str = lvCP930Str & lvMainPay3TypeDscp & ":" & Format(lvPay3, gAmtFmt) & " "
            End If
            If lvPay4 > 0 Then
                lvCP930Str = lvCP930Str & lvMainPay4TypeDscp & ":" & Format(lvPay4, gAmtFmt)
            End If
            Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)
            lvCP930Str = ")"
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        ElseIf lvMainPayType <> "" _
        And lvMainSubTotal <> 0 Then
            getMainPayType(lvMainPay1TypeDscp, lvMainPay2TypeDscp, lvMainPay3TypeDscp, lvMainPay4TypeDscp)
            lvCP930Str = "  ("
            Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)
            lvCP930Str = ""

            If lvMainSubTotal <> 0 Then
                lvCP930Str = lvCP930Str & _T("現金", "") & ":" & Format(lvMainSubTotal, gAmtFmt) & " "
            End If
            If lvPay1 > 0 Then
                lvCP930Str = lvCP930Str & lvMainPay1TypeDscp & ":" & Format(lvPay1, gAmtFmt) & " "
            End If
            If lvPay2 > 0 Then
                lvCP930Str = lvCP930Str & lvMainPay2TypeDscp & ":" & Format(lvPay2, gAmtFmt) & " "
            End If
            If lvPay3 > 0 Then
                lvCP930Str = lvCP930Str & lvMainPay3TypeDscp & ":" & Format(lvPay3, gAmtFmt) & " "
            End If
            If lvPay4 > 0 Then
                lvCP930Str = lvCP930Str & lvMainPay4TypeDscp & ":" & Format(lvPay4, gAmtFmt)
            End If
            Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)
            lvCP930Str = ")"
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        If lvCustNO <> "" Then
            ' The signature line prints only for the "(複式)" or "(公司招待)" labels. "(複式)" is set when
            ' the pay-type lookup fails. The line uses the same 16-character masking rule as the
            ' header.
            If mvPayTypeDscp = "(" & _T("複式", "") & ")" _
            Or mvPayTypeDscp = "(" & _T("公司招待", "") & ")" _
            Then
                If Len(lvCustNO) >= 16 And lvMainPayType <> "" Then
                    lvCP930Str = " SIGN:[XXXX-XXXX-XXXX-" & RightFS(lvCustNO, 4) & "] "
                Else
                    lvCP930Str = " SIGN:[" & lvCustNO & "] "
                End If
                Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
            End If
        End If

        ' A non-empty gsBatchKey adds one extra blank line before the slip remarks.
        If gsBatchKey <> "" Then
            lvCP930Str = ""
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        ' The main slip remark prints even when empty, producing a blank line. The four extra
        ' remarks print indented, and only when set.
        lvCP930Str = mvSlipRemark
        Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)

        If mvSlipRemark1 <> "" Then
            lvCP930Str = "  " & mvSlipRemark1
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        If mvSlipRemark2 <> "" Then
            lvCP930Str = "  " & mvSlipRemark2
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        If mvSlipRemark3 <> "" Then
            lvCP930Str = "  " & mvSlipRemark3
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If
        If mvSlipRemark4 <> "" Then
            lvCP930Str = "  " & mvSlipRemark4
            Call bmBase.EP_Line(pvCPrinter, lvEP, lvCP930Str)
        End If

        ' FS S sets double-byte character spacing, and the length-prefixed form is used here as
        ' well.
        lvCP930Str = "" & FS & "S" & Chr(0) & Chr(0)
        lvCP930Str = Chr(Len(lvCP930Str) Mod 256) & Chr(Len(lvCP930Str) \ 256) & lvCP930Str
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        ' ESC d 1 feeds one line, then GS V sends the ESC/POS paper-cut command.
        lvCP930Str = "" & ESC & "d" & Chr(1)
        lvCP930Str = Chr(Len(lvCP930Str) Mod 256) & Chr(Len(lvCP930Str) \ 256) & lvCP930Str
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        lvCP930Str = "" & GS & "V" & "B" & Chr(0)
        Call bmBase.EP_Put(pvCPrinter, lvEP, lvCP930Str)

        DoEvents()
        ' Success is reported only after every command, including the cut, has been sent.
        PrintCheck_RPSC = True
LabelExit:
        ' Resume Next here stops an error in EP_Close from jumping back into Label_Proc and
        ' looping.
        On Error Resume Next
        Call bmBase.EP_Close(pvCPrinter, lvEP)

        Exit Function
Label_Proc:
        ' After the error is logged, control goes to LabelExit, so the printer is closed and the
        ' function returns False.
        Call bmBase.ErrorProc("frmTM88_PrintCheck_RPSC")
        GoTo LabelExit
        Resume Next
    End Function

End Class
