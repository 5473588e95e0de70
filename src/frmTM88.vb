' Prints a checkout receipt for one check number through the vsp print control, and can preview it
' on this form. It reads the check header from OCHECK and optional invoice numbers from INVOICE.
' It reads order lines from ORDERI, in a shape chosen by msPrintCheckSort, and customer data from
' Cust. It then lays out a header, an item table, a free-item table, totals, a payment breakdown
' and a footer, driven by form-level flags and registry settings. Values such as mvOrderPID,
' mvUserID, mvCustTotal and mvVIPNo are written to variables outside the method. Option Compare
' Text makes string comparisons in this file case-insensitive.
Option Compare Text

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the whole document reaches EndDoc. Any early exit or runtime error
    ''' returns False. pvChangeMsg is printed as given, and pvRePrintFlag is appended after the
    ''' check number on billed checks.
    ''' </summary>
    Public Function PrintCheck58S1(ByVal pvCPrinter As String, ByVal pvCheckNo As String, ByVal pvPreview As Boolean _
                                    , Optional ByVal pvChangeMsg As String = "", Optional ByVal pvRePrintFlag As String = "") As Boolean
        On Error GoTo lblErr
        Dim mhPrinter As IntPtr
        ' Set first so that every early GoTo ExitSub, and the error handler, return False.
        PrintCheck58S1 = False
        Dim rs As FitsRS, rsI As FitsRS, rsh As FitsRS, mvMsg As String, mvBNo As String
        Dim mvQty As Integer
        Dim mvTotalAddItemAmt As Decimal
        Dim mvCheckDate As Object, mvCheckAmt As Decimal, mvBillTime As String, mvCustNO As Object
        Dim mvService As Integer
        Dim mvPayAmt1 As Decimal, mvPayAmt2 As Decimal, mvPayAmt3 As Decimal, mvPayAmt4 As Decimal
        Dim mvPayType As String, mvPayTypeInfo As String
        Dim mvOrderAmt As Decimal, mvTax As Integer, mvDiscount As Integer
        Dim mvDeductAmt As Object, mvCheckDeductAmt As Object
        ' In VB.NET every name in one Dim list shares the trailing As type, so all five of these
        ' are Decimal and keep fractions. mvQty is Integer, so a fractional quantity is rounded
        ' when it is assigned.
        Dim mvQty1, mvFreeQty, mvAmt, mvPrice, mvAmt1 As Decimal
        Dim mvCashAmt As Decimal
        Dim mvChangeAmt As Object
        Dim mvPrtData As String
        Dim mvCount As Integer
        Dim mvServType As String
        Dim mvBarCodeType As String, mvBarCodeData As String
        Dim mvStoreName, mvStoreName1, mvStoreName2, mvStoreName3, mvStoreName4 As String
        Dim mvPrintCheckNo As Object, mvStr As String
        Dim mvPrintCheck As String
        Dim mvNTAmt As Decimal, mvTempTitle As String
        Dim mvPID As String
        Dim mvRefKPType As String, mvRemark As String, mvShowRemark As String
        Dim mvInvBNo As String, mvInvRemark As String
        Dim mvInvPrintCardType As String
        Dim mvEnterTime As Object, mvRemark1 As String, mvOrderRemark As String
        Dim mi As Object
        Dim mvMainPayType1, mvMainPayType2, mvMainPayType3, mvMainPayType4 As String
        Dim mvDeductAmt1 As Decimal
        Dim vCustName, vCustAddr As String, vTel1, vRemark1, vRemark2, vRemark3 As String
        Dim vAddr As String, vRemark As Object
        Dim mvRePrint As String
        Dim mvDeductDiscountAmt As Decimal
        Dim mvRemarkString As String, mvFreeRemark As String
        Dim mvSaveDevice As String, mvTemp As String, mvTblNo As String, mvTypeNo As String
        Dim mvItemName As String, mvItemType As String, mvPriceCap As String, mvDItemName As String
        Dim mvDelMark As String, mvCustName As String, mvTel1 As String
        Dim mvCheckFreeRemark As String
        Dim mvTotalCost As Decimal
        ' Tracks whether StartDoc has run. ExitSub uses it to discard a half-built document after
        ' an error, and it is cleared right after EndDoc so a finished receipt is not discarded.
        Dim mvDocStarted As Boolean = False


        ' An empty flag leaves the reprint mark blank; any other text is shown verbatim beside the
        ' check number.
        If pvRePrintFlag = "" Then
            mvRePrint = ""
        Else
            mvRePrint = pvRePrintFlag
        End If
        mvSaveDevice = vsp.Device
        '    初使設定
        If IsPrinterInstalled(pvCPrinter) = False Then
            ' A missing printer ends the method before vsp is touched, returning False with only
            ' this message shown.
            vMsg = _T("沒有安裝印表機", "") & ":" & pvCPrinter
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        Else
            vsp.Device = pvCPrinter
            If pvPreview = True Then
                vsp.Preview = True
            Else
                vsp.Preview = False
            End If
        End If

        ' The check header must exist. With no OCHECK row the method leaves through ExitSub before
        ' StartDoc, so nothing is printed and False is returned.
        vSQL = "SELECT *"
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " ORDER BY CheckNo"
        rs = goFC.Execute(vSQL, 0)
        If rs.EOF Then GoTo ExitSub
        '    開帳日期
        mvCheckDate = rs("CheckDate") & ""
        '    帳單號碼
        mvCheckNo = rs("CheckNo") & ""
        '    結帳金額
        mvCheckAmt = Val(rs("CheckAmt") & "")
        '    結帳時間
        mvBillTime = rs("BillTime") & ""
        '    客戶編號
        mvCustNO = rs("CustNO") & ""
        '    服務費
        mvService = Val(rs("Service") & "")
        ' Tax, discount and service are Integer, so fractional amounts from Val are rounded on
        ' assignment. CheckAmt stays Decimal.
        mvOrderAmt = Val(rs("OrderAmt") & "")
        mvTax = Val(rs("Tax") & "")
        mvDiscount = Val(rs("Discount") & "")
        mvCheckDeductAmt = Val(rs("DeductAmt") & "")
        ' mvCustTotal, mvServID, mvUserID and mvVIPNo are not local, so they still hold this
        ' check's values after the method returns.
        mvCustTotal = Val(rs("CustTotal") & "")
        mvServID = rs("ServID") & ""
        mvUserID = rs("UserID") & ""
        mvRemark1 = rs("Remark") & ""
        mvVIPNo = rs("VIPNo") & ""

        '   產生條碼
        If mvPrintCheckBarCode <> "" Then
            ' The setting is read as a three-character type, then data from the fifth character
            ' on. The fourth character is skipped as a separator; for example "ABC:12345" gives
            ' type "ABC" and data "12345".
            mvBarCodeType = LeftFS(mvPrintCheckBarCode, 3)
            mvBarCodeData = Mid(mvPrintCheckBarCode, 5)
            ' The barcode goes through its own raw printer handle, opened and closed here before
            ' the vsp document starts. A failed open aborts the whole receipt and returns False.
            If EscP_Open(pvCPrinter, mhPrinter) = False Then
                mvMsg = _T("出單機連線錯誤", "") & ":" & pvCPrinter
                frmMsg.ShowMsg(mvMsg, "", False)
                GoTo ExitSub
            End If
            EscBarCode(mhPrinter, mvBarCodeType, mvBarCodeData, mvCheckAmt, pvCheckNo)
            EscP_Close(mhPrinter)
        End If

        '  現金
        mvCashAmt = Val(rs("CashAmt") & "")
        mvPayAmt1 = Val(rs("PayAmt1") & "")
        mvPayAmt2 = Val(rs("PayAmt2") & "")
        mvPayAmt3 = Val(rs("PayAmt3") & "")
        mvPayAmt4 = Val(rs("PayAmt4") & "")
        mvPayType = rs("PayType") & ""
        mvPayTypeInfo = ""
        ' An empty pay type means cash. A zero or negative check amount is labelled with the
        ' settle wording instead of cash received.
        If mvPayType = "" Then
            mvPayTypeInfo = _T("現收", "")
            If mvCheckAmt > 0 Then
                mvPayTypeDscp = "(" & _T("現收", "") & ")"
            Else
                mvPayTypeDscp = "(" & _T("結帳", "") & ")"
            End If
        Else
            ' A pay type code that GetCodeDscp cannot resolve is shown as the mixed-payment label.
            ' A resolved code shows its description, plus "+cash" when part was paid in cash.
            If GetCodeDscp("PayType", mvPayType, mvPayTypeInfo, "", Nothing) = False Then
                mvPayTypeDscp = "(" & _T("複式", "") & ")"
            Else
                If mvCashAmt > 0 Then
                    mvPayTypeDscp = "(" & mvPayTypeInfo & "+" & _T("現金", "") & ")"
                Else
                    mvPayTypeDscp = "(" & mvPayTypeInfo & ")"
                End If
            End If
        End If
        mvInvBNo = ""
        mvInvPrintCardType = ""
        mvInvRemark = ""
        mvBNo = ""
        ' Invoices are listed only for billed checks (BillTime set) and when msPrintCheckInvNo is
        ' "Y". Deleted invoices are excluded by the DelMark filter.
        If mvBillTime <> "" And msPrintCheckInvNo = "Y" Then
            vSQL = "Select * From INVOICE "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & "   AND DelMark = '' "
            vSQL = vSQL & " ORDER BY InvNo"
            rsI = goFC.Execute(vSQL, 0)
            Do While Not rsI.EOF
                mvRemark = rsI("Remark") & ""
                ' When several invoices carry a BNo, the last one in InvNo order wins.
                If rsI("BNo") & "" <> "" Then mvBNo = rsI("BNo") & ""
                ' Only remarks starting "C/N:" contribute, and only their last four characters.
                ' For example "C/N:001234" has length 10, so Mid from 7 gives "1234". Other
                ' remarks become empty.
                If Mid(mvRemark, 1, 4) = "C/N:" Then
                    mvRemark = Mid(mvRemark, Len(mvRemark) - 3, 4)
                Else
                    mvRemark = ""
                End If
                ' Invoice numbers, card types and C/N codes are joined with "/" in the same order,
                ' one slot per invoice, so the three lists line up position by position.
                If mvInvBNo = "" Then
                    mvInvBNo = rsI("InvNo") & ""
                    mvInvPrintCardType = rsI("CardType") & ""
                    mvInvRemark = mvRemark
                Else
                    mvInvBNo = mvInvBNo & "/" & rsI("InvNo") & ""
                    mvInvPrintCardType = mvInvPrintCardType & "/" & rsI("CardType") & ""
                    mvInvRemark = mvInvRemark & "/" & mvRemark
                End If
                rsI.MoveNext()
            Loop
        End If
        If mvPayTypeInfo = _T("信用卡", "") Then
            ' 發票卡別是否列印在信用卡
            If gvInputCardType = "Y" Then
                mvPayTypeDscp = mvPayTypeDscp & "" & mvInvPrintCardType
            End If
        End If

        ' Mode "Y" groups identical items and sums Qty and Amt. It leaves out rows with a price
        ' but zero amount, which the free-item section after the main loop prints instead.
        If msPrintCheckSort = "Y" Then
            vSQL = "SELECT i.OrderPID "
            vSQL = vSQL & "   , i.TypeNo, i.ItemName, i.ItemType "
            vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.RefKPType "
            vSQL = vSQL & "   , i.Price , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & "   AND Not (i.Price <> 0 AND i.Amt = 0 ) "
            vSQL = vSQL & " GROUP BY i.OrderPID "
            vSQL = vSQL & "   , i.TypeNo, i.ItemName"
            vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
            vSQL = vSQL & " ORDER BY i.OrderPID, i.TypeNo, i.ItemName "
        ElseIf msPrintCheckSort = "NR" Then
            vSQL = "SELECT * "
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & "   AND Qty > 0 "
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        Else
            vSQL = "SELECT * "
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        End If
        rsI = goFC.Execute(vSQL, 0)
        ' The first item's OrderPID seeds mvOrderPID, so the loop prints no merge marker for the
        ' first table. With no items, the first ORDERH row is used; if that is also missing,
        ' mvOrderPID keeps whatever value it already had.
        If Not rsI.EOF Then
            mvOrderPID = rsI("OrderPID") & ""
        Else
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by OrderPID"
            rsh = goFC.Execute(vSQL, 0)
            If Not rsh.EOF Then
                mvOrderPID = rsh("OrderPID") & ""
            End If
        End If

        ' 開始列印
        vsp.StartDoc()
        mvDocStarted = True

        ' The table number is the part of OrderPID before the first "-". For "A12-0305", InStr
        ' gives 4 and mvTemp is 3, so the result is "A12". With no dash InStr gives 0, the value
        ' is -1, and the whole ID is used.
        mvTemp = InStr(1, mvOrderPID, "-", CompareMethod.Text) - 1
        If mvTemp < 1 Then mvTemp = Len(mvOrderPID)
        mvTblNo = Mid(mvOrderPID, 1, mvTemp)
        With vsp
            .TableSep = "#;"
            mvStoreName1 = ""
            mvTempTitle = 0
            ' Logo mode "Y" draws a 950-square logo and indents the title with spaces beside it.
            ' Mode "L" draws a 2800-wide banner and moves the title down by 850 through
            ' mvTempTitle.
            If mvPrintCheckLogo = "Y" Then
                .X1 = 100
                .Y1 = 100
                .X2 = .X1 + 950
                .Y2 = .Y1 + 950
                .Picture = Me.picLogo.Image
                mvStoreName1 = "     "
            ElseIf mvPrintCheckLogo = "L" Then
                .X1 = 100
                .Y1 = 100
                .X2 = .X1 + 2800
                .Y2 = .Y1 + 850
                .Picture = Me.picLogo.Image
                mvStoreName1 = ""
                mvTempTitle = "850"
            End If
            .FontName = "Tahoma"
            .LineSpacing = 110
            .SpaceBefore = 50
            .TextAlign = 6
            ' mvTempTitle holds "0" or "850" and is added as a number, which places the title
            ' below an "L" banner.
            .CurrentY = mvYLT + 100 + mvTempTitle
            .CurrentX = mvXLT + 200
            ' 列印桌號/單號
            If mvPrintCheckNoTblName = "Y" Then
                If mvPrintCheckCustName = "Y" Then
                    .FontSize = 10
                    .FontBold = True
                    .CtlText = mvStoreName1 & gCustName & vbCrLf
                End If
            Else
                If mvPrintCheckCustName = "Y" Then
                    .FontSize = 10
                    .FontBold = True
                    If msPrintNoSeqNo = "Y" Then
                        .CtlText = mvStoreName1 & gCustName & ":" & mvTblNo & vbCrLf
                    Else
                        If gvHideTimeMark = "Y" Then
                            .CtlText = mvStoreName1 & gCustName & ":" & mvTblNo & "-C" & Mid(mvOrderPID, Len(mvOrderPID) - 1, 2) & vbCrLf
                        Else
                            .CtlText = mvStoreName1 & gCustName & ":" & mvOrderPID & vbCrLf
                        End If
                    End If
                Else
                    .FontSize = 14
                    .FontBold = True
                    If msPrintNoSeqNo = "Y" Then
                        .CtlText = mvStoreName1 & _T("桌名", "") & ":" & mvTblNo & vbCrLf
                    Else
                        If gvHideTimeMark = "Y" Then
                            .CtlText = mvStoreName1 & _T("桌次", "") & ":" & mvTblNo & "-C" & Mid(mvOrderPID, Len(mvOrderPID) - 1, 2) & vbCrLf
                        Else
                            .CtlText = mvStoreName1 & _T("桌次", "") & ":" & mvOrderPID & vbCrLf
                        End If
                    End If
                End If
            End If
            .CurrentY = .CurrentY + 200
            ' After a square logo the cursor drops a further 300 to clear it, and the indent grows
            ' to eight spaces for the store-name line below.
            If mvStoreName1 <> "" Then
                .CurrentY = .CurrentY + 300
                mvStoreName1 = mvStoreName1 & "   "
            End If

            .FontSize = miPrintCheckFontSize - 1
            '      增加發票表頭
            mvStoreName = ""
            mvStoreName2 = ""
            mvStoreName3 = ""
            mvStoreName4 = ""
            ' Four invoice-header parameters are fetched; only a successful lookup is upper-cased.
            ' The first line is printed even when empty, and the other three are printed only when
            ' non-empty.
            If msPrintCheckInvHead = "Y" Then
                If goFC.GetParamValue("InvHead0", mvStoreName) = True Then
                    mvStoreName = UCase(mvStoreName)
                End If
                If goFC.GetParamValue("InvHead1", mvStoreName2) = True Then
                    mvStoreName2 = UCase(mvStoreName2)
                End If
                If goFC.GetParamValue("InvHead2", mvStoreName3) = True Then
                    mvStoreName3 = UCase(mvStoreName3)
                End If
                If goFC.GetParamValue("InvHead3", mvStoreName4) = True Then
                    mvStoreName4 = UCase(mvStoreName4)
                End If
                mvStr = mvStoreName1 & mvStoreName
                .CtlText = mvStr & vbCrLf
                If mvStoreName2 <> "" Then
                    mvStr = mvStoreName2
                    .CtlText = mvStr & vbCrLf
                End If
                If mvStoreName3 <> "" Then
                    mvStr = mvStoreName3
                    .CtlText = mvStr & vbCrLf
                End If
                If mvStoreName4 <> "" Then
                    mvStr = mvStoreName4
                    .CtlText = mvStr & vbCrLf
                End If
            End If
            mvPrintCheckNo = pvCheckNo
            ' Reformats the printed check number. If the seventh character is "-", the eighth
            ' character is replaced by "C", so "ABCDEF-123" becomes "ABCDEF-C23". Otherwise the
            ' first eight characters are followed by "-C" and the last two, so "ABCDEFGH12"
            ' becomes "ABCDEFGH-C12".
            If mvPrintCheckNoTime = "Y" Or gvHideTimeMark = "P" Then
                If Mid(pvCheckNo, 7, 1) = "-" Then
                    mvPrintCheckNo = Mid(pvCheckNo, 1, 7) & "C" & Mid(pvCheckNo, 9)
                Else
                    mvPrintCheckNo = Mid(pvCheckNo, 1, 8) & "-C" & Mid(pvCheckNo, Len(pvCheckNo) - 1, 2)
                End If
            End If
            ' This overrides the above with the bill time as four digits plus the last character
            ' of the check number. An unbilled check uses the current time; for example 14:05 and
            ' a check ending in "7" gives "14057".
            If mvPrintCheckNoCheckNo = "Y" Then
                If mvBillTime = "" Then
                    mvPrintCheckNo = Format(Now(), "HHmm") & Mid(pvCheckNo, Len(pvCheckNo), 1)
                Else
                    mvPrintCheckNo = Format(mvBillTime, "hhmm") & Mid(pvCheckNo, Len(pvCheckNo), 1)
                End If
            End If
            .FontSize = 10
            ' Unbilled and billed checks use different labels. Only billed checks show the payment
            ' description and reprint mark. The time text ends in spaces rather than a line break,
            ' so the staff field prints on the same line.
            If mvBillTime = "" Then
                If msPrintCheckNoNo <> "Y" Then .CtlText = _T("單號", "") & ":" & mvPrintCheckNo & vbCrLf
                If mvPrintCheckNoTime <> "Y" Then .CtlText = _T("印單時間", "") & ":" & Format(Now(), "HH:mm") & "   "
                .CtlText = _T("人員", "") & ":" & FixLenLeft(mvUserID, 6) & vbCrLf
            Else
                If msPrintCheckNoNo <> "Y" Then .CtlText = _T("單號", "") & ":" & mvPrintCheckNo & " " & mvPayTypeDscp & "" & mvRePrint & vbCrLf
                If mvPrintCheckNoTime <> "Y" Then .CtlText = _T("印單", "") & ":" & Format(Now(), "HH:mm") & "   "
                .CtlText = _T("收款", "") & ":" & FixLenLeft(mvUserID, 6) & vbCrLf
            End If
            ' Only the remark of the first ORDERH row, in OrderPID order, is printed.
            If msPrintCheckHRemark = "Y" Then
                vSQL = "SELECT *"
                vSQL = vSQL & " FROM ORDERH h "
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
                vSQL = vSQL & " order by OrderPID"
                rsh = goFC.Execute(vSQL, 0)
                If Not rsh.EOF Then
                    mvOrderRemark = rsh("Remark") & ""
                    .CtlText = mvOrderRemark & vbCrLf
                End If
            End If

            If mvCustNO <> "" Then
                ' A customer number of 13 or more characters on a non-cash payment is masked to
                ' its last four characters. For example "1234567812345678" prints as
                ' "[XXXX-XXXX-XXXX-5678]".
                If Len(mvCustNO) >= 13 And mvPayType <> "" Then
                    .CtlText = "[XXXX-XXXX-XXXX-" & Mid(mvCustNO, Len(mvCustNO) - 3, 4) & "]" & vbCrLf
                Else
                    .CtlText = "[" & mvCustNO & "]" & vbCrLf
                End If
            End If

            .FontBold = False

            mvTotalAddItemAmt = 0
            mvCustName = ""
            mvTel1 = ""
            ' Without a VIP number the guest count prints only when positive. With one, the count
            ' is always printed together with the VIP number, and the name is added when
            ' msPrintCheckVipName is "Y".
            If mvVIPNo = "" Then
                '          沒有會員就印單桌數
                If Val(mvCustTotal) > 0 Then
                    mvPrtData = _T("客數", "") & ":" & mvCustTotal
                    .Paragraph = mvPrtData
                End If
            Else
                vSQL = "Select CustNo, CustName, TBonusAmt, Tel1, BillAddr1, BillAddr2, TPoint "
                vSQL = vSQL & " From Cust"
                vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo, False)
                rsh = goFC.Execute(vSQL, 0)
                If Not rsh.EOF Then
                    mvCustName = rsh("CustName") & ""
                    mvTotalAddItemAmt = Val(rsh("TBonusAmt") & "")
                    mvTel1 = rsh("Tel1") & "." & rsh("BillAddr1") & rsh("BillAddr2")
                End If

                '          有會員
                '          客戶名稱
                If msPrintCheckVipName = "Y" Then
                    mvPrtData = _T("客數", "") & ":" & mvCustTotal & " (VIP: " & mvVIPNo & " " & mvCustName & ")"
                Else
                    mvPrtData = _T("客數", "") & ":" & mvCustTotal & " (VIP:" & mvVIPNo & ")"
                End If
                .Paragraph = mvPrtData
                ' rsh still holds the Cust row from above. Points are printed only when that
                ' customer was found and either a point rate is set or mvInvPrintPoint is "Y".
                If Val(gdVIPPointRate) > 0 Or mvInvPrintPoint = "Y" Then
                    If Not rsh.EOF Then
                        mvPrtData = _T("累積點數", "") & ": " & rsh("TPoint") & ""
                        .Paragraph = mvPrtData
                    End If
                End If
            End If

            ' The C/N part appears when the joined remark string is non-empty, and it keeps the
            ' "/" slots built in the invoice loop.
            If mvBillTime <> "" And msPrintCheckInvNo = "Y" Then
                mvPrtData = _T("發票號碼", "") & ": " & mvInvBNo
                ' 增加C/N
                If mvInvRemark <> "" Then
                    mvPrtData = mvPrtData & " C/N:" & mvInvRemark
                End If
                vsp.Paragraph = mvPrtData
            End If

            '      列印表頭
            mvPrintCheck = "<1610#^490#>660"
            .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
            .TableBorder = 0
            mvPrtData = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("金額", "") & ";"
            .AddTable(mvPrintCheck, "", mvPrtData)
            .FontBold = False
            .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
            .CurrentY = .CurrentY + 20

        End With
        mvDeductAmt1 = 0
        mvDeductDiscountAmt = 0
        vsp.FontSize = 10
        vsp.TableBorder = 0
        mvPrintCheck = "<1610#^490#>660"
        mvDeductAmt = 0
        mvCount = 0
        mvTotalCost = 0
        mvNTAmt = 0
        ' Main item loop. Each row may be adjusted, skipped through nextx, or added to running
        ' totals: mvCount for the item count, mvNTAmt for tax-free items, mvDeductAmt for deposit
        ' deductions, mvDeductAmt1 for other deductions, and mvDeductDiscountAmt for
        ' collected-on-behalf amounts. The totals section uses these sums.
        Do While Not rsI.EOF
            mvItemName = rsI("ItemName") & ""
            mvItemType = rsI("ItemType") & ""
            mvPriceCap = rsI("PriceCap") & ""
            mvPrice = Val(rsI("Price") & "")
            mvTypeNo = Val(rsI("TypeNo") & "")
            mvQty = Val(rsI("Qty") & "")
            mvAmt = Val(rsI("Amt") & "")
            mvPID = rsI("OrderPID") & ""
            mvServType = rsI("ServType") & ""
            mvRefKPType = rsI("RefKPType") & ""
            mvRemark = rsI("ItemName") & ""
            ' In "NR" mode the DelMark count is removed from the quantity and the amount is
            ' recomputed. For example Qty 3, DelMark 1 and Price 50 give Qty 2 and Amt 100. A
            ' result of 0 is then skipped at the zero-quantity check.
            If msPrintCheckSort = "NR" Then
                mvDelMark = rsI("DelMark") & ""
                If ValFS(mvDelMark) > 0 Then
                    mvQty = mvQty - ValFS(mvDelMark)
                    mvAmt = mvQty * mvPrice
                End If
            End If

            ' When the item name already ends in ")", the two default size captions are dropped so
            ' no redundant suffix is printed.
            If Mid(mvItemName, Len(mvItemName), 1) = ")" Then

                Select Case mvPriceCap
                    Case _T("例", ""), _T("小", "")
                        mvPriceCap = ""
                End Select

            End If

            mvDItemName = mvItemName
            If mvServType <> "" Then
                If mvChkNoServType <> "Y" Then
                    ' Service type is appended in brackets unless it is switched off or the table
                    ' number starts with one of the takeout or delivery labels. Only the first two
                    ' characters of the table number are compared.
                    Select Case Mid(mvTblNo, 1, 2)
                        Case _T("外賣", ""), _T("外帶", "")
                        Case _T("外送", "")
                        Case Else
                            mvDItemName = mvDItemName & "[" & mvServType & "]"
                    End Select
                End If
            End If

            ' Items with TypeNo 100 or more, or of type "ND", get a trailing "*".
            If ValFS(mvTypeNo) >= 100 Or mvItemType = "ND" Then
                mvDItemName = mvDItemName & "*"
            End If
            ' A change of OrderPID means rows from a merged table follow. A marker row with that
            ' ID is printed and becomes the new current ID.
            If mvPID <> mvOrderPID Then
                mvPrtData = " ." & _T("併單桌", "") & ":" & mvPID & ".##;"
                vsp.AddTable(mvPrintCheck, "", mvPrtData)
                mvOrderPID = mvPID

            End If
            ' Zero-quantity rows print nothing and add to no total.
            If mvQty = 0 Then
            Else
                Select Case mvItemType
                    ' Types S1 and SN are never added to mvCount. With skip "Y", a zero-price row
                    ' takes its price from the numeric Remark of the matching MenuItem, when that
                    ' value is positive.
                    Case "S1", "SN"
                        Select Case msPrintCheckSkip
                            Case "Y"
                                '   檢查Remark
                                If mvPrice = 0 Then
                                    vRemark = 0
                                    vSQL = "Select Remark From MenuItem"
                                    vSQL = vSQL & " Where ItemName = " & QuotStr(mvItemName, False)
                                    vSQL = vSQL & "   And TypeNo = " & ValFS(mvTypeNo)
                                    rsh = goFC.Execute(vSQL, 0)
                                    If Not rsh.EOF Then
                                        vRemark = Val(rsh("Remark") & "")
                                        If vRemark > 0 Then
                                            mvPrice = vRemark
                                            mvAmt = mvPrice * mvQty
                                        End If
                                    End If
                                End If
                            ' Skip mode "S" reads the price from the item name after "*". For
                            ' example "Tea*40" with Qty 2 displays "Tea" with price 40 and amount
                            ' 80. A "*" in first position or no "*" leaves the row unchanged.
                            Case "S"
                                Dim m4Pos As Object = InStr(1, mvItemName, "*", CompareMethod.Text)
                                If m4Pos > 1 Then
                                    mvDItemName = Mid(mvItemName, 1, m4Pos - 1)
                                    mvPrice = Val(Mid(mvItemName, m4Pos + 1))
                                    mvAmt = mvPrice * mvQty
                                End If
                            Case "F"
                                If mvAmt = 0 Then
                                    GoTo nextx
                                End If
                        End Select
                    ' For S2, S3 and SX, skip "Y" hides zero-amount rows and priced rows whose
                    ' name starts with "^", and indents the rest. Skip "S" hides rows without a
                    ' "*" price. These types count toward mvCount only when the price is not
                    ' negative.
                    Case "S2", "S3", "SX"
                        Select Case msPrintCheckSkip
                            Case "Y"
                                If mvAmt = 0 Then
                                    GoTo nextx
                                ElseIf mvPrice > 0 And Mid(mvItemName, 1, 1) = "^" Then
                                    GoTo nextx
                                Else
                                    mvDItemName = " -" & mvDItemName
                                End If
                            Case "S"
                                Dim m4Pos As Object = InStr(1, mvItemName, "*", CompareMethod.Text)
                                If m4Pos > 1 Then
                                    mvDItemName = Mid(mvItemName, 1, m4Pos - 1)
                                    mvPrice = Val(Mid(mvItemName, m4Pos + 1))
                                    mvAmt = mvPrice * mvQty
                                Else
                                    GoTo nextx
                                End If
                            Case "F"
                                If mvAmt = 0 Then
                                    GoTo nextx
                                End If
                            Case Else
                                mvDItemName = " -" & mvDItemName
                        End Select

                        If mvPrice >= 0 Then
                            mvCount = mvCount + mvQty
                        End If
                    ' A1, T1, AN and TN are never counted. They are printed wrapped in parentheses
                    ' after the same skip rules, except that in mode "S" a "^" name is hidden even
                    ' when unpriced.
                    Case "A1", "T1", "AN", "TN"
                        Select Case msPrintCheckSkip
                            Case "S"
                                Dim m4Pos As Object = InStr(1, mvItemName, "*", CompareMethod.Text)
                                If m4Pos > 1 Then
                                    mvDItemName = Mid(mvItemName, 1, m4Pos - 1)
                                    mvPrice = Val(Mid(mvItemName, m4Pos + 1))
                                    mvAmt = mvPrice * mvQty
                                Else
                                    If mvAmt = 0 Then
                                        GoTo nextx
                                    ElseIf Mid(mvItemName, 1, 1) = "^" Then
                                        GoTo nextx
                                    End If
                                End If

                            Case "Y"
                                If mvAmt = 0 Then
                                    GoTo nextx
                                ElseIf mvPrice > 0 And Mid(mvItemName, 1, 1) = "^" Then
                                    GoTo nextx
                                End If
                            Case "F"
                                If mvAmt = 0 Then
                                    GoTo nextx
                                End If
                        End Select

                        mvDItemName = " (" & mvDItemName & ") "
                    ' NT rows feed the tax-free total printed after the check amount, and they are
                    ' counted like normal items.
                    Case "NT"
                        mvNTAmt = mvNTAmt + mvAmt
                        If mvPrice >= 0 Then
                            mvCount = mvCount + mvQty
                        End If
                    Case Else
                        Select Case msPrintCheckSkip
                            Case "F"
                                If mvAmt = 0 Then
                                    GoTo nextx
                                End If
                        End Select

                        If mvPrice >= 0 Then
                            mvCount = mvCount + mvQty
                        End If
                End Select
                '       品項備註
                mvShowRemark = ""
                ' A negative price marks a deduction. Deposit deductions never print as rows and
                ' are summed into mvDeductAmt for their own totals line.
                If mvPrice < 0 Then
                    If mvItemName = _T("訂金抵扣", "") Then
                        mvDeductAmt = mvDeductAmt + Val(mvAmt)
                        GoTo nextx
                    Else

                        ' With mvChkNoDeductDetail "Y", qualifying deductions (not "支出", and
                        ' either type IA, NS, SN or SX or an empty RefKPType) are summed and
                        ' hidden. The printed branches below add the same rows to mvDeductAmt1, so
                        ' the sum is the same either way; only the row display differs.
                        If mvChkNoDeductDetail = "Y" Then
                            If mvItemName <> _T("支出", "") Then

                                Select Case mvItemType
                                    Case "IA", "NS", "SN", "SX"
                                        mvDeductAmt1 = mvDeductAmt1 + Val(mvAmt)
                                        GoTo nextx
                                    Case Else
                                        If mvRefKPType = "" Then
                                            mvDeductAmt1 = mvDeductAmt1 + Val(mvAmt)
                                            GoTo nextx
                                        End If
                                End Select
                            End If
                        End If

                        If msPrintCheckSort = "Y" Then
                            If mvItemName <> _T("支出", "") Then
                                Select Case mvItemType
                                    Case "IA", "NS", "SN", "SX"
                                        mvDeductAmt1 = mvDeductAmt1 + Val(mvAmt)
                                    Case Else
                                        If mvRefKPType = "" Then
                                            mvDeductAmt1 = mvDeductAmt1 + Val(mvAmt)
                                        End If
                                End Select
                            End If

                            ' In grouped mode one printed row stands for several ORDERI rows.
                            ' Their remarks are concatenated in order time and cut to 20
                            ' characters.
                            vSQL = "Select Remark, Amt "
                            vSQL = vSQL & " From ORDERI"
                            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                            vSQL = vSQL & "   AND OrderPID = " & QuotStr(mvPID, False)
                            vSQL = vSQL & "   AND ItemName = " & QuotStr(mvItemName, False)
                            vSQL = vSQL & "   AND Price = " & Val(mvPrice)
                            vSQL = vSQL & " order by OrderTime"
                            rsh = goFC.Execute(vSQL, 0)
                            Do While Not rsh.EOF
                                mvShowRemark = mvShowRemark & rsh("Remark")
                                rsh.MoveNext()
                            Loop
                            If Len(mvShowRemark) > 20 Then mvShowRemark = Mid(mvShowRemark, 1, 20)
                        Else
                            If mvItemName <> _T("支出", "") Then
                                Select Case mvItemType
                                    Case "IA", "NS", "SN", "SX"
                                        mvDeductAmt1 = mvDeductAmt1 + mvAmt
                                    Case Else
                                        If mvRefKPType = "" Then
                                            mvDeductAmt1 = mvDeductAmt1 + mvAmt
                                        End If
                                End Select
                            End If
                            mvShowRemark = rsI("Remark") & ""
                        End If

                    End If
                Else
                    ' Non-negative rows with RefKPType "NI" add to the collected-on-behalf total,
                    ' which is later taken out of the order amount.
                    If mvRefKPType = "NI" Then mvDeductDiscountAmt = mvDeductDiscountAmt + mvAmt


                    If msPrintCheckItemRemark = "Y" Then
                        ' In grouped mode, remarks are joined with "/" from underlying rows whose
                        ' quantity differs from DelMark. Rows where the two match contribute no
                        ' remark.
                        If msPrintCheckSort = "Y" Then
                            mvShowRemark = ""
                            vSQL = "Select Qty, DelMark , Remark "
                            vSQL = vSQL & " From ORDERI"
                            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                            vSQL = vSQL & "   AND OrderPID = " & QuotStr(mvPID, False)
                            vSQL = vSQL & "   AND ItemName = " & QuotStr(mvItemName, False)
                            vSQL = vSQL & "   AND TypeNo = " & ValFS(mvTypeNo)
                            vSQL = vSQL & "   AND Price = " & ValFS(mvPrice)
                            vSQL = vSQL & "   AND Qty > 0 "
                            rsh = goFC.Execute(vSQL, 0)
                            Do While Not rsh.EOF
                                mvQty1 = ValFS(rsh("Qty") & "")
                                mvFreeQty = Val(rsh("DelMark") & "")
                                If mvQty1 <> mvFreeQty Then
                                    If mvShowRemark = "" Then
                                        mvShowRemark = rsh("Remark") & ""
                                    Else
                                        mvShowRemark = mvShowRemark & "/" & rsh("Remark")
                                    End If
                                End If
                                rsh.MoveNext()
                            Loop
                        Else
                            mvShowRemark = rsI("Remark") & ""
                        End If
                    End If
                End If

                mvPrtData = ""
                ' For a market-price caption the actual price is shown in parentheses; any other
                ' caption is appended after "-".
                If mvPriceCap = "" Then
                    mvPrtData = mvPrtData & mvDItemName & "#"
                Else
                    If mvPriceCap = _T("時價", "") Then
                        mvPrtData = mvPrtData & mvDItemName & "(" & mvPrice & ")#"
                    Else
                        mvPrtData = mvPrtData & mvDItemName & "-" & mvPriceCap & "#"
                    End If
                End If
                mvPrtData = mvPrtData & mvQty & "#"
                mvPrtData = mvPrtData & mvAmt & ";"

                vsp.AddTable(mvPrintCheck, "", mvPrtData)
                If mvShowRemark <> "" Then
                    ' A remark gets its own full-width row under the item so it does not squeeze
                    ' the name column.
                    vsp.AddTable("3000", "", "  [" & mvShowRemark & "]")
                End If
            End If
nextx:
            rsI.MoveNext()
        Loop
        vsp.DrawLine(mvXLT, vsp.CurrentY, 2800, vsp.CurrentY)
        ' The item count is printed only when the registry setting chkCountItem under AP7/WS is
        ' "Y".
        If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
            mvPrtData = "<" & _T("合計", "") & ":" & mvCount & _T("份", "") & ">"
            vsp.Paragraph = mvPrtData
        End If

        mvCheckFreeRemark = ""
        If GetSetting("AP7", "KP", "chkCheckFreeRemark", "") = "Y" Then mvCheckFreeRemark = "Y"
        ' Free items print only in grouped mode, because only that query left them out of the main
        ' loop, and not when skip is "F". These are rows with a price but zero amount.
        If msPrintCheckSort = "Y" And msPrintCheckSkip <> "F" Then
            '   分項列印招待
            '   先找出金額為0的項目
            If mvCheckFreeRemark = "Y" Then
                vSQL = "SELECT i.OrderPID "
                vSQL = vSQL & "   , i.ItemName"
                vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price, i.Remark "
                vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
                vSQL = vSQL & " FROM ORDERI i "
                vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
                vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "
                vSQL = vSQL & " GROUP BY i.OrderPID"
                vSQL = vSQL & "   , i.ItemName"
                vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price, i.Remark "
                vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType, i.Remark"
            Else
                vSQL = "SELECT i.OrderPID "
                vSQL = vSQL & "   , i.ItemName"
                vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price"
                vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
                vSQL = vSQL & " FROM ORDERI i "
                vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
                vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "
                vSQL = vSQL & " GROUP BY i.OrderPID"
                vSQL = vSQL & "   , i.ItemName"
                vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
                vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType"
            End If
            rsI = goFC.Execute(vSQL, 0)
            Do While Not rsI.EOF
                mvItemName = rsI("ItemName") & ""
                mvPriceCap = rsI("PriceCap") & ""
                mvQty = Val(rsI("Qty") & "")
                mvPrice = Val(rsI("Price") & "")
                ' The notional value is quantity times price. For example 2 at 80 prints
                ' "Name(160)". It is hidden when mvPrintCheckNoFreeAmt is "Y", and a negative
                ' value is never shown.
                mvAmt1 = mvQty * mvPrice
                If mvCheckFreeRemark = "Y" Then
                    mvRemarkString = rsI("Remark") & ""
                Else
                    mvRemarkString = ""
                End If
                If mvRemarkString = "" Then
                    mvFreeRemark = _T("招待", "")
                Else
                    mvFreeRemark = mvRemarkString
                End If
                If mvQty = 0 Then GoTo nextz
                If mvPrintCheckNoFreeAmt = "Y" Then
                    mvAmt1 = 0
                End If
                mvPrtData = ""
                If mvPriceCap = "" Then
                    mvPrtData = mvPrtData & mvItemName
                Else
                    mvPrtData = mvPrtData & mvItemName & "-" & mvPriceCap
                End If
                If mvAmt1 > 0 Then
                    mvPrtData = mvPrtData & "(" & mvAmt1 & ")#"
                Else
                    mvPrtData = mvPrtData & "#"
                End If
                mvPrtData = mvPrtData & mvQty & "#"
                mvPrtData = mvPrtData & mvFreeRemark & ";"

                vsp.AddTable(mvPrintCheck, "", mvPrtData)
nextz:
                rsI.MoveNext()
            Loop
        End If
        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 12
        vsp.FontBold = True
        vsp.TableBorder = 0
        vsp.TextAlign = 6

        ' Totals use two right-aligned columns, a label then an amount.
        mvPrintCheck = ">1450#>1350;"
        ' Collected-on-behalf amounts are printed, then taken out of mvOrderAmt. Every figure
        ' below uses the reduced order amount; the grand total adds them back.
        If mvDeductDiscountAmt <> 0 Then
            mvPrtData = _T("預代收", "") & ":" & "#" & Format(mvDeductDiscountAmt, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(mvPrintCheck, "", mvPrtData, "", "", True)
            ' 假如有代收產生負數
            mvOrderAmt = mvOrderAmt - mvDeductDiscountAmt
        End If
        ' The deduction sums come from negative-price rows, so subtracting them raises the figure.
        ' For example OrderAmt 900, mvDeductAmt1 -50 and mvDeductAmt -200 give 900 + 50 + 200 =
        ' 1150.
        If mvDeductAmt1 + mvDeductAmt <> 0 Then
            mvPrtData = _T("消費額", "") & ":" & "#" & Format(mvOrderAmt - mvDeductAmt1 - mvDeductAmt, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(mvPrintCheck, "", mvPrtData, "", "", True)
        Else
            mvPrtData = _T("消費額", "") & ":" & "#" & Format(mvOrderAmt, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(mvPrintCheck, "", mvPrtData, "", "", True)
        End If

        If Val(mvService) > 0 Then
            mvPrtData = _T("服務費", "") & ":" & "#" & Format(mvService, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(mvPrintCheck, "", mvPrtData, "", "", True)
        End If
        ' Discount label rule: the registry flag forces the plain label. A check remark longer
        ' than three characters replaces the label, and a shorter non-empty remark is added in
        ' parentheses; for example "VIP" gives the label followed by "(VIP)".
        If Val(mvDiscount) > 0 Then
            If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then
                mvPrtData = _T("折扣", "") & ":" & "#-" & Format(mvDiscount, gAmtFmt) & _T("元", "") & ";"
            Else
                If Len(mvRemark1) > 3 Then
                    mvPrtData = "(" & mvRemark1 & ")#-" & Format(mvDiscount, gAmtFmt) & _T("元", "") & ";"
                Else
                    If mvRemark1 = "" Then
                        mvPrtData = _T("折扣", "") & ":" & "#-" & Format(mvDiscount, gAmtFmt) & _T("元", "") & ";"
                    Else
                        mvPrtData = _T("折扣", "") & ":" & "(" & mvRemark1 & ")#-" & Format(mvDiscount, gAmtFmt) & _T("元", "") & ";"
                    End If
                End If
            End If
            vsp.AddTable(mvPrintCheck, "", mvPrtData, "", "", True)
        End If

        If GetSetting("AP7", "KP", "chkPrintSalesTotal", "") = "Y" Then
            ' Grand total as traced: with OrderAmt 900 after the step above, collected 100,
            ' discount 30, deductions -50 and -200, and service 100, the total is 900 + 100 - 30 +
            ' 50 + 200 + 100 = 1320. It is framed with border 2 and the border is then reset.
            mvPrtData = "  " & _T("合計", "") & ":" & "#" & Format(mvOrderAmt + mvDeductDiscountAmt - mvDiscount - mvDeductAmt1 - mvDeductAmt + mvService, gAmtFmt) & _T("元", "") & ";"
            vsp.TableBorder = 2
            vsp.AddTable(mvPrintCheck, "", mvPrtData, "", "", True)
            vsp.TableBorder = 0
        End If

        If mvDeductAmt1 <> 0 Then
            mvPrtData = _T("抵扣額", "") & ":" & "#" & Format(mvDeductAmt1, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(mvPrintCheck, "", mvPrtData, "", "", True)
        End If

        If mvDeductAmt <> 0 Then

            mvPrtData = _T("訂金抵扣", "") & ":" & "#" & Format(mvDeductAmt, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(mvPrintCheck, "", mvPrtData, "", "", True)
        End If

        If Val(mvTax) > 0 Then
            mvPrtData = mvTaxCap & "#" & Format(mvTax, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(mvPrintCheck, "", mvPrtData, "", "", True)
        End If

        ' The check-level deduction is printed with a leading minus under the caption from
        ' gvDeductAmtCap.
        If Val(mvCheckDeductAmt) <> 0 Then
            mvPrtData = gvDeductAmtCap & "#-" & Format(mvCheckDeductAmt, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(mvPrintCheck, "", mvPrtData, "", "", True)
            If gvCustCheckType = "4" Then
            End If
        End If

        If mvTblNo = _T("會員加值", "") Then
            If gvCustCheckType = "4" Then
            End If
        End If

        vsp.TableBorder = 2
        ' The settled amount comes straight from OCHECK and is not rebuilt from the lines above.
        mvPrtData = _T("結帳額", "") & ":" & "#" & Format(mvCheckAmt, gAmtFmt) & _T("元", "") & ";"
        vsp.AddTable(mvPrintCheck, "", mvPrtData, "", "", True)
        vsp.TableBorder = 0

        If mvPrintCheckNTAmt = "Y" Then
            ' Taxable is the check amount minus the tax-free item total. For example 500 and 120
            ' print as tax-free 120 and taxable 380.
            mvPrtData = _T("免稅金額", "") & ": " & mvNTAmt & ", " & _T("應稅", "") & ": " & mvCheckAmt - mvNTAmt
            vsp.FontSize = 11
            vsp.CurrentX = mvXLT + 50
            vsp.CurrentY = vsp.CurrentY + 50
            vsp.Paragraph = mvPrtData
        End If
        '   結帳方式
        mvMainPayType1 = "" : mvMainPayType2 = "" : mvMainPayType3 = "" : mvMainPayType4 = ""
        ' A breakdown prints for mixed payment "X", or for any non-cash type that also took cash.
        ' Cash is listed when non-zero, and each of the four pay amounts only when positive, under
        ' labels that getMainPayType fills in.
        If mvPayType = "X" Then
            ' 多種付款方式時列出金額
            Call getMainPayType(mvMainPayType1, mvMainPayType2, mvMainPayType3, mvMainPayType4)

            mvPrtData = "("
            If mvCashAmt <> 0 Then mvPrtData = mvPrtData & _T("現金", "") & ":" & Format(mvCashAmt, "#,##0") & " "
            If mvPayAmt1 > 0 Then
                mvPrtData = mvPrtData & mvMainPayType1 & ":" & Format(mvPayAmt1, "#,##0") & " "
            End If
            If mvPayAmt2 > 0 Then
                mvPrtData = mvPrtData & mvMainPayType2 & ":" & Format(mvPayAmt2, "#,##0") & " "
            End If
            If mvPayAmt3 > 0 Then
                mvPrtData = mvPrtData & mvMainPayType3 & ":" & Format(mvPayAmt3, "#,##0") & " "
            End If
            If mvPayAmt4 > 0 Then
                mvPrtData = mvPrtData & mvMainPayType4 & ":" & Format(mvPayAmt4, "#,##0")
            End If
            mvPrtData = mvPrtData & ")"
            vsp.FontSize = 11
            vsp.CurrentX = mvXLT + 50
            vsp.CurrentY = vsp.CurrentY + 50
            vsp.Paragraph = mvPrtData
        ElseIf mvPayType <> "" And mvCashAmt <> 0 Then
            ' 多種付款方式時列出金額
            Call getMainPayType(mvMainPayType1, mvMainPayType2, mvMainPayType3, mvMainPayType4)

            mvPrtData = "("
            If mvCashAmt <> 0 Then mvPrtData = mvPrtData & _T("現金", "") & ":" & Format(mvCashAmt, "#,##0") & " "
            If mvPayAmt1 > 0 Then
                mvPrtData = mvPrtData & mvMainPayType1 & ":" & Format(mvPayAmt1, "#,##0") & " "
            End If
            If mvPayAmt2 > 0 Then
                mvPrtData = mvPrtData & mvMainPayType2 & ":" & Format(mvPayAmt2, "#,##0") & " "
            End If
            If mvPayAmt3 > 0 Then
                mvPrtData = mvPrtData & mvMainPayType3 & ":" & Format(mvPayAmt3, "#,##0") & " "
            End If
            If mvPayAmt4 > 0 Then
                mvPrtData = mvPrtData & mvMainPayType4 & ":" & Format(mvPayAmt4, "#,##0")
            End If
            mvPrtData = mvPrtData & ")"
            vsp.FontSize = 11
            vsp.CurrentX = mvXLT + 50
            vsp.CurrentY = vsp.CurrentY + 50
            vsp.Paragraph = mvPrtData
        End If

        ' Change is printed only on billed checks, when enabled, and when the caller passed a
        ' message.
        If msPrintCheckChange = "Y" And mvBillTime <> "" Then
            ' 決定是否列印找零金額
            If pvChangeMsg = "" Then
                mvChangeAmt = ""
            Else
                mvChangeAmt = pvChangeMsg
            End If

            If mvChangeAmt <> "" Then
                vsp.Paragraph = mvChangeAmt
            End If
        End If

        vsp.FontBold = True
        vsp.TextAlign = 6
        vsp.FontSize = 10
        vsp.CurrentY = vsp.CurrentY + 250
        vsp.FontSize = 10
        ' Each of the four slip remarks prints only when set. Only the first one adds extra space
        ' above.
        If mvSlipRemark1 <> "" Then
            vsp.CurrentY = vsp.CurrentY + 100
            vsp.Paragraph = " " & mvSlipRemark1
        End If
        If mvSlipRemark2 <> "" Then
            vsp.Paragraph = " " & mvSlipRemark2
        End If
        If mvSlipRemark3 <> "" Then
            vsp.Paragraph = " " & mvSlipRemark3
        End If
        If mvSlipRemark4 <> "" Then
            vsp.Paragraph = " " & mvSlipRemark4
        End If
        vsp.CurrentY = vsp.CurrentY + 100
        '   列印入座時間
        vsp.FontSize = 10
        mvEnterTime = ""
        ' The enter time is taken from the earliest ORDERH FileDate. The line at the end of this
        ' block prints even when it is empty, so mvSlipRemark always appears.
        If mvPrintCheckEnterTime = "Y" Then
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by FileDate "
            rsh = goFC.Execute(vSQL, 0)
            If Not rsh.EOF Then
                mvEnterTime = "<" & _T("入座時間", "") & ":" & FormatFS(rsh("FileDate"), "HH:mm") & ">"
            End If
        End If
        vsp.CurrentX = mvXLT + 50
        vsp.FontBold = False
        vsp.FontSize = 10
        vsp.Paragraph = mvEnterTime & " " & mvSlipRemark

        If gsBatchKey <> "" Then
            mi = 1
        End If
        ' When the PrintCheckCustAddr parameter is "Y", a VIP check prints the customer's name,
        ' phone and address. BillAddr2 is joined to the address and Remark1 to the remark. Fields
        ' stay blank when the customer row is missing.
        If mvVIPNo <> "" Then
            vAddr = goFC.Param("PrintCheckCustAddr", "")
            If vAddr = "Y" Then
                vCustAddr = ""
                vCustName = ""
                vTel1 = ""
                vRemark2 = ""
                vRemark3 = ""
                vRemark1 = ""
                vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark, Remark1 From Cust "
                vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo, False)
                rs = goFC.Execute(vSQL, 0)
                If Not rs.EOF Then
                    vCustName = rs("CustName") & ""
                    vTel1 = rs("Tel1") & ""
                    vCustAddr = rs("BillAddr1") & ""
                    vRemark1 = rs("BillAddr2") & ""
                    vRemark3 = rs("Remark1") & ""
                    vRemark2 = rs("Remark") & ""
                End If
                vsp.Paragraph = "."
                vsp.Paragraph = _T("客戶", "") & ":" & vCustName
                vsp.Paragraph = _T("電話", "") & ":" & vTel1
                vsp.Paragraph = _T("地址", "") & ":" & vCustAddr & "" & vRemark1
                vsp.Paragraph = _T("備註", "") & ":" & vRemark2 & "" & vRemark3
            End If
        End If
        '   會員資料
        If gvCustCheckType = "R" And mvVIPNo <> "" Then
            vSQL = "Select * "
            vSQL = vSQL & " From Cust"
            vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo, False)
            rsh = goFC.Execute(vSQL, 0)
            If Not rsh.EOF Then
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.FontBold = False
                vsp.FontSize = 11
                vsp.Paragraph = " " & _T("會員名稱", "") & ": " & rsh("CustName") & ""
                vsp.Paragraph = " " & _T("累積消費", "") & ": " & rsh("TPoint") & ""
                vsp.Paragraph = " (" & _T("未含本次結帳金額", "") & ")"
                vsp.Paragraph = " " & _T("有效期限", "") & ": " & rsh("GoodThru") & ""
            End If
        End If

        ' The flag is cleared so ExitSub will not discard the finished document, and the table
        ' border is returned to 4.
        vsp.EndDoc()
        mvDocStarted = False
        vsp.TableBorder = 4
        ' In preview mode this form is shown modally, so the call does not return until the user
        ' closes it.
        If vsp.Preview Then
            vMsg = _T("結帳單印表完成", "") & ".."
            lblMsg.Text = vMsg
            DoEvents()
            Me.ShowDialog()
        End If
        DoEvents()
        PrintCheck58S1 = True
' Cleanup shared by success, early exits and errors. On Error Resume Next stops a failure here
' from re-entering the handler, and KillDoc runs only if a document was started but not ended.
ExitSub:
        On Error Resume Next
        If mvDocStarted Then vsp.KillDoc()
        Exit Function

' Errors are reported under this method's tag and then sent through ExitSub, so the result stays
' False.
lblErr:
        Call ErrorProc("frmTM88_PrintCheck58S1")
        GoTo ExitSub
        Resume Next
    End Function
End Class
