' Prints a customer bill for one check number on a receipt printer: it opens the printer port,
' loads the check header from OCHECK, its invoices, its ORDERI item lines and optionally the
' member record, then sends header lines, item lines, totals, payment breakdown, remarks and cut
' commands in a fixed order. The printer handle from EP_Open is passed to every EP_Put, EP_Line,
' EscSetSpace and EscBarCode call, and EP_Close runs at PrintOK on both normal and early exits.
' Form-level fields (mvPayTypeDscp, mvOrderPID, mvServID, mvUserID) are overwritten here and read
' again later in the same method. Many optional lines depend on "Y" flags held in ms*, mv* and gv*
' fields or on GetSetting values.
Option Compare Text

Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports ADODB

Partial Public Class frmTM88

    ''' <summary>
    ''' Returns True only after the final cut command is sent; an early jump to PrintOK (port not
    ''' opened or check not found) leaves the result False. Because ErrHand resumes at the next
    ''' statement, a runtime error is logged but printing goes on and can still end with True.
    ''' </summary>
    Public Function PrintCheckESC(pvCPrinter As String, _
           pvCheckNo As String, Optional pvChangeMsg As String = "", Optional pvRePrintFlag As String = "") As Boolean
        ' Every error goes through ErrHand, which logs it and continues with the following
        ' statement rather than leaving the method.
        On Error GoTo ErrHand
        Dim vPortHnd As IntPtr
        Dim vRs As FitsRS, vRs1 As FitsRS, vRsOrderH As FitsRS
        Dim vMsg As String = ""
        Dim vData As String = ""
        Dim vPayTypeDscp As String

        Dim vBarCode As String, vBarCodeNo As String
        Dim vBarCodeH As String
        ' The barcode setting is taken once here; its first three characters later also decide
        ' whether an extra cut command is sent.
        vBarCode = mvPrintCheckBarCode
        Dim vInvNo As String, vCardType As String
        Dim vCheckDate, vCheckAmt, vTime, vReprint
        Dim vCustTotal As Integer, vCustNO, vCashAmt, vPayType
        Dim vOrderAmt, vTax, vDiscount, vDeductAmt
        Dim vRemark
        Dim vPayAmt1, vPayAmt2, vPayAmt3, vPayAmt4, vServCharge

        Dim vQty As Decimal
        Dim vPrice As Decimal = 0
        Dim vAmt As Decimal = 0
        Dim vTotalItemQty As Decimal
        Dim vTotalDAmt, vTotalNTAmt As Decimal
        Dim vOrderPID As Object
        Dim vInvHead0 As String, vInvHead1 As String, vInvHead2 As String, vInvHead3 As String

        Dim vTBonusAmt As Integer

        Dim vTypeNo, vTblName, vTblSeq As String

        Dim vPrtpaper As String

        Dim vTotalPrice As Decimal

        Dim vRemark1 As String
        Dim vBarDesc As String
        Dim vVIPNo As String

        Dim vItemName_Bak As String, vPriceCap1 As String
        Dim vItemType, vItemName, vRefKPType, vServType, vPriece
        Dim vItemNamePrice As String

        Dim bContinue As Boolean

        Dim vChangeMsg As Object
        Dim vCPrinter As Object

        ' Empty and non-empty input give the same value, so this just copies pvChangeMsg; it is
        ' set again from pvChangeMsg before the change line is printed.
        vChangeMsg = IIf(pvChangeMsg = "", "", pvChangeMsg)

        vCPrinter = pvCPrinter
        ' vPortHnd gets no value in this method before this call, and every later printer call
        ' passes it along, so nothing can be sent unless this open succeeds.
        bContinue = EP_Open(vCPrinter, vPortHnd, 9600, 0)

        If bContinue = False Then
            ' The error text includes the printer name so the operator can tell which printer
            ' could not be reached.
            vMsg = _T("出單機連線錯誤", "") & ":" & vCPrinter
            frmMsg.ShowMsg(vMsg, "", False)
            ' Skips straight to closing the port, so the function returns False.
            GoTo PrintOK
        End If

        vPrtpaper = ""

        ' The reprint mark (empty or the caller's text) is appended after the payment description
        ' on the check-number line.
        vReprint = IIf(pvRePrintFlag = "", "", pvRePrintFlag)

        ' DoEvents lets the form keep handling window messages while the printer is being fed.
        DoEvents()
        ' ESC "@" is the ESC/POS initialize command, sent first so modes left over from an earlier
        ' job do not carry into this bill.
        vData = ESC & "@"
        EP_Put(vCPrinter, vPortHnd, vData)

        'Begin : 位置 
        DoEvents()
        vData = ESC & "a" & Chr(0)
        EP_Put(vCPrinter, vPortHnd, vData)

        vSQL = "SELECT *"
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " ORDER BY CheckNo"
        ' One OCHECK row per check number is expected; only the first row is read.
        vRs = goFC.Execute(vSQL, 0)

        ' When the check does not exist the printer has already been initialized, but nothing else
        ' is printed and False is returned.
        If vRs.EOF Then GoTo PrintOK

        ' Text fields are joined with "" so a null column becomes an empty string, and numbers go
        ' through Val so empty or null becomes 0.
        vCheckDate = vRs("CheckDate") & ""
        vCheckAmt = Val(vRs("CheckAmt") & "")

        vTime = vRs("BillTime") & ""

        vServCharge = Val(vRs("Service") & "")
        vOrderAmt = Val(vRs("OrderAmt") & "")
        vTax = Val(vRs("Tax") & "")
        vDiscount = Val(vRs("Discount") & "")
        vDeductAmt = Val(vRs("DeductAmt") & "")
        ' mvServID and mvUserID are form-level fields that stay set after this call; mvUserID is
        ' printed below as the cashier.
        mvServID = vRs("ServID") & ""

        mvUserID = vRs("UserID") & ""
        vRemark = vRs("Remark") & ""
        vCustTotal = Val(vRs("CustTotal") & "")
        vCustNO = vRs("CustNO") & ""

        vCashAmt = Val(vRs("CashAmt") & "")
        vPayAmt1 = Val(vRs("PayAmt1") & "")
        vPayAmt2 = Val(vRs("PayAmt2") & "")
        vPayAmt3 = Val(vRs("PayAmt3") & "")
        vPayAmt4 = Val(vRs("PayAmt4") & "")
        vVIPNo = vRs("VIPNo") & ""

        vTBonusAmt = 0

        vPayType = vRs("PayType") & ""
        vPayTypeDscp = ""

        ' With no pay type the bill is treated as cash: the bracketed label shows the cash caption
        ' when CheckAmt is above 0 and the settle caption otherwise.
        If vPayType = "" Then
            vPayTypeDscp = _T("現收", "")
            If vCheckAmt > 0 Then
                mvPayTypeDscp = "(" & _T("現收", "") & ")"
            Else
                mvPayTypeDscp = "(" & _T("結帳", "") & ")"
            End If
        Else
            ' A pay type code without a description gets the mixed-payment caption; otherwise the
            ' description is shown, with "+cash" added when some cash was also paid, e.g. a card
            ' code plus CashAmt 100 gives "(card+cash)".
            Call GetCodeDscp("PayType", vPayType, vPayTypeDscp, "", Nothing)
            If vPayTypeDscp = "" Then
                mvPayTypeDscp = "(" & _T("複式", "") & ")"
            Else
                If vCashAmt > 0 Then
                    mvPayTypeDscp = "(" & vPayTypeDscp & "+" & _T("現金", "") & ")"
                Else
                    mvPayTypeDscp = "(" & vPayTypeDscp & ")"
                End If
            End If
        End If

        vInvNo = "" : vCardType = ""
        ' Invoice numbers are loaded only for a bill that has a BillTime and only when the
        ' invoice-number flag is on; the same test decides whether they are printed.
        If vTime <> "" And msPrintCheckInvNo = "Y" Then
            '取得發票號碼
            vSQL = "Select * From INVOICE "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & "   AND DelMark = ''"   '未作廢
            vSQL = vSQL & " ORDER BY InvNo"
            vRs1 = goFC.Execute(vSQL, 0)
            ' Several active invoices are joined in InvNo order with "/", e.g. two rows give
            ' "AB001/AB002", and their card types are joined the same way.
            Do While vRs1.EOF = False
                If vInvNo = "" Then
                    vInvNo = vRs1("InvNo") & ""
                    vCardType = vRs1("CardType") & ""
                Else
                    vInvNo = vInvNo & "/" & vRs1("InvNo") & ""
                    vCardType = vCardType & "/" & vRs1("CardType") & ""
                End If
                vRs1.MoveNext()
            Loop
        End If

        '信用卡 - 顯示卡別
        If vPayTypeDscp = _T("信用卡", "") Then
            If gvInputCardType = "Y" Then
                mvPayTypeDscp = mvPayTypeDscp & "" & vCardType
            End If
        End If

        vOrderPID = "" : vTblName = "" : vTblSeq = ""

        ' In sort mode identical items are grouped and their Qty and Amt summed, and rows with a
        ' nonzero Price but zero Amt are left out here; those are printed later by the second loop
        ' as complimentary items.
        If msPrintCheckSort = "Y" Then
            vSQL = "SELECT i.OrderPID, i.TblName, i.TblSeq, i.TypeNo "
            vSQL = vSQL & "   , i.ItemType, i.ItemName "
            vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
            vSQL = vSQL & "   , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & "   AND Not (i.Price <> 0 AND i.Amt = 0 ) "
            vSQL = vSQL & " GROUP BY i.OrderPID, i.TblName, i.TblSeq "
            vSQL = vSQL & "   , i.TypeNo, i.ItemName"
            vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
            vSQL = vSQL & " ORDER BY i.OrderPID, i.TblName, i.TblSeq, i.TypeNo, i.ItemName  "
        Else
            ' Without sort mode every ORDERI row of the check is printed separately in order-entry
            ' sequence.
            vSQL = "SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        End If
        vRs1 = goFC.Execute(vSQL, 0)

        ' The first item row supplies the table name and sequence for the title, and its OrderPID
        ' becomes mvOrderPID so the first group never prints a merged-table marker.
        If vRs1.EOF = False Then
            vOrderPID = vRs1("OrderPID") & ""
            vTblName = vRs1("TblName") & ""
            vTblSeq = vRs1("TblSeq") & ""
            mvOrderPID = vOrderPID
        Else
            ' A check with no item rows still gets its table name from the first ORDERH row;
            ' mvOrderPID is left unchanged in that case.
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by OrderPID "
            vRsOrderH = goFC.Execute(vSQL, 0)
            If vRsOrderH.EOF = False Then
                vOrderPID = vRsOrderH("OrderPID") & ""
                vTblName = vRsOrderH("TblName") & ""
                vTblSeq = vRsOrderH("TblSeq") & ""
            End If
        End If

        'Begin: 設定字型 
        If gvCustApp = "TALNONOR" Then
            vData = ESC & Chr(33) & Chr(0)
            EP_Put(vCPrinter, vPortHnd, vData)

            vData = FS & Chr(33) & Chr(12)
            EP_Put(vCPrinter, vPortHnd, vData)

            vData = "    " & gCorpName & vbCrLf
            EP_Put(vCPrinter, vPortHnd, vData)

            vData = ESC & Chr(33) & Chr(0)
            EP_Put(vCPrinter, vPortHnd, vData)

            vData = FS & Chr(33) & Chr(0)
            EP_Put(vCPrinter, vPortHnd, vData)
        End If

        '隱藏時表示
        If mvPrintCheckNoTime = "Y" Or gvHideTimeMark = "P" Then
            If Mid(pvCheckNo, 7, 1) = "-" Then
                vBarDesc = LeftFS(pvCheckNo, 7) & "C" & Mid(pvCheckNo, 9)
            Else
                vBarDesc = LeftFS(pvCheckNo, 8) & "-C" & RightFS(pvCheckNo, 2)
            End If
        Else
            vBarDesc = pvCheckNo
        End If

        If mvPrintCheckNoCheckNo = "Y" Then
            ' With this flag the shown number is replaced by the bill time formatted with "hhmm"
            ' followed by the last character of the description built above.
            vBarDesc = Format(vTime, "hhmm") & RightFS(vBarDesc, 1)
        End If

        'Begin: 設定字型 
        vData = ESC & Chr(33) & Chr(0)
        EP_Put(vCPrinter, vPortHnd, vData)

        vData = FS & Chr(33) & Chr(12)
        EP_Put(vCPrinter, vPortHnd, vData)

        'Begin: 單號或桌號 
        vData = ESC & "a" & Chr(1)
        EP_Put(vCPrinter, vPortHnd, vData)

        If mvPrintCheckNoTblName = "Y" Then
            '單號桌號第二行不顯示
        Else
            If msPrintNoSeqNo = "Y" Then
                vMsg = "[" & _T("帳單", "") & "] " & vTblName & vbCrLf
            Else
                vMsg = "[" & _T("帳單", "") & "] " & vTblName & "-" & vTblSeq & vbCrLf
            End If
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If
        vData = ESC & Chr(33) & Chr(0)
        EP_Put(vCPrinter, vPortHnd, vData)

        vData = FS & Chr(33) & Chr(0)
        EP_Put(vCPrinter, vPortHnd, vData)

        'Begin : 位置 
        vData = ESC & "a" & Chr(0)
        EP_Put(vCPrinter, vPortHnd, vData)

        ' EscSetSpace is called after the font reset so line height and character spacing apply to
        ' the body text.
        Call EscSetSpace(vPortHnd)  '設定行高及字間距

        'Begin : 抬頭 2017-08-28
        vInvHead0 = ""
        vInvHead1 = ""
        vInvHead2 = ""
        vInvHead3 = ""
        ' Up to four header lines come from stored parameters and are printed centered in upper
        ' case; a parameter that is not found leaves its line empty.
        If msPrintCheckInvHead = "Y" Then
            If goFC.GetParamValue("InvHead0", vInvHead0) Then
                vInvHead0 = UCase(vInvHead0)
            End If
            If goFC.GetParamValue("InvHead1", vInvHead1) Then
                vInvHead1 = UCase(vInvHead1)
            End If
            If goFC.GetParamValue("InvHead2", vInvHead2) Then
                vInvHead2 = UCase(vInvHead2)
            End If
            If goFC.GetParamValue("InvHead3", vInvHead3) Then
                vInvHead3 = UCase(vInvHead3)
            End If
            vData = ESC & "a" & Chr(1)
            EP_Put(vCPrinter, vPortHnd, vData)
            vData = "" & vInvHead0
            EP_Line(vCPrinter, vPortHnd, vData)

            If vInvHead1 <> "" Then
                vData = vInvHead1
                EP_Line(vCPrinter, vPortHnd, vData)
            End If
            If vInvHead2 <> "" Then
                vData = vInvHead2
                EP_Line(vCPrinter, vPortHnd, vData)
            End If

            ' The third header line is dropped when the first and second extra lines are both
            ' empty.
            If vInvHead1 & vInvHead2 = "" Then
                vInvHead3 = ""
            End If
            If vInvHead3 <> "" Then
                vData = vInvHead3
                EP_Line(vCPrinter, vPortHnd, vData)
            End If

            vData = ESC & "a" & Chr(0)
            EP_Put(vCPrinter, vPortHnd, vData)
        End If

        'Begin: 單號或桌號 
        If msPrintCheckNoNo <> "Y" Then
            '單號印在一行
            vMsg = "" & _T("單號", "") & ": " & vBarDesc
            vMsg = vMsg & " " & mvPayTypeDscp & "" & vReprint
        Else
            vMsg = " " & mvPayTypeDscp & "" & vReprint
        End If
        EP_Line(vCPrinter, vPortHnd, vMsg)

        If vCustNO <> "" Then
            '統一編號  --> 長卡號顯示XXXXX
            If Len(vCustNO) >= 16 And vPayType <> "" Then
                vMsg = "[XXXX-XXXX-XXXX-" & RightFS(vCustNO, 4) & "]"
                EP_Line(vCPrinter, vPortHnd, vMsg)
            Else
                vMsg = "[" & vCustNO & "]"
                EP_Line(vCPrinter, vPortHnd, vMsg)
            End If
        End If

        vMsg = _T("收銀", "") & ": " & FixLenLeft(mvUserID, 6)
        EP_Line(vCPrinter, vPortHnd, vMsg)

        '### 沒有客數, 印成: 印單 : 2007/04/20  06:26
        '### 有客數印成: 印單 : 2007/04/20 06:26 客數: 1
        If Val(vCustTotal) < 1 Then
            vMsg = _T("印單", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
        Else
            vMsg = _T("印單", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm") & "   " & _T("客數", "") & ":" & vCustTotal
        End If
        EP_Line(vCPrinter, vPortHnd, vMsg)

        If vVIPNo <> "" Then
            '會員編號
            vMsg = _T("會員編號", "") & ": " & vVIPNo & ""

            '如結帳單印出 會員姓名
            If msPrintCheckVipName = "Y" Then
                vSQL = "select CustNo, CustName, TBonusAmt, TPoint "
                vSQL = vSQL & " From CUST "
                vSQL = vSQL & " Where CustNo = " & QuotStr(vVIPNo, False)
                vRs = goFC.Execute(vSQL, 0)
                If vRs.EOF = False Then
                    If Val(gdVIPPointRate) > 0 Then
                        vMsg = _T("會員", "") & ": " & vRs("CustName") & "(" & vVIPNo & ")" & " " & _T("點數", "") & ":" & vRs("TPoint")
                    Else
                        vMsg = _T("會員", "") & ": " & vRs("CustName") & "(" & vVIPNo & ")"
                    End If
                    vTBonusAmt = Val(vRs("TBonusAmt") & "")
                End If
            End If
            'End 如結帳單印出 會員姓名

            EP_Line(vCPrinter, vPortHnd, vMsg)

            '印出累積點數
            If mvInvPrintPoint = "Y" Then
                ' This query passes the member number as a parameter through CmdExecute instead of
                ' building it into the SQL text.
                vRs = New FitsRS(CmdExecute(gCnt, "select TPoint From CUST Where CustNo = ?", vVIPNo), "", False)
                If vRs.EOF = False Then
                    vMsg = _T("累積點數", "") & ": " & vRs("TPoint") & ""
                    EP_Line(vCPrinter, vPortHnd, vMsg)
                End If
            End If
        End If

        If vTime <> "" And msPrintCheckInvNo = "Y" Then
            vMsg = _T("發票號碼", "") & ": " & vInvNo
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        'Begin: 縮小字型 
        vData = ESC & Chr(33) & Chr(0)
        ' The command is prefixed with its length as two characters, low byte first: the
        ' three-character command gives Chr(3) & Chr(0).
        vData = Chr(Len(vData) Mod 256) & Chr(Len(vData) \ 256) & vData
        EP_Put(vCPrinter, vPortHnd, vData)

        '### 印菜單 PRINT ITEM
        '----------------------------------------------------
        vMsg = "--------------------------------------"
        EP_Line(vCPrinter, vPortHnd, vMsg)
        vMsg = " " & _T("品名", "") & " x " & _T("數量", "") & "                     " & _T("金額", "")
        EP_Line(vCPrinter, vPortHnd, vMsg)
        vMsg = "--------------------------------------"
        EP_Line(vCPrinter, vPortHnd, vMsg)

        Dim sbBarDesc As String
        ' The item section can be printed in double width and height when the EscP_DH setting
        ' under AP7/KP is "Y"; spacing is set again after the mode change.
        sbBarDesc = GetSetting("AP7", "KP", "EscP_DH", "")
        If sbBarDesc = "Y" Then
            '倍寬倍高
            vData = ESC & Chr(33) & Chr(16)
            EP_Put(vCPrinter, vPortHnd, vData)

            vData = FS & Chr(33) & Chr(8)
            EP_Put(vCPrinter, vPortHnd, vData)

            Call EscSetSpace(vPortHnd)  '設定行高及字間距
        End If

        vTotalItemQty = 0
        vTotalDAmt = 0 : vTotalNTAmt = 0
        ' vRs1 was not moved after reading the first row, so this loop starts at the first item
        ' row.
        Do While vRs1.EOF = False
            '原菜單名稱及品種
            vItemName_Bak = vRs1("ItemName") & ""
            vItemType = vRs1("ItemType") & ""

            vPrice = Val(vRs1("Price") & "")

            vRefKPType = vRs1("RefKPType") & ""
            vServType = vRs1("ServType") & ""
            vPriceCap1 = vRs1("PriceCap") & ""

            ' TypeNo is kept as a number so that any item type 100 or above, like ItemType ND,
            ' gets the "*ND" marker.
            vTypeNo = Val(vRs1("TypeNo") & "")
            vQty = Val(vRs1("Qty") & "")
            vAmt = ValFS(vRs1("Amt") & "")
            vOrderPID = vRs1("OrderPID") & ""

            ' A name already ending with ")" does not get the two listed price captions appended
            ' as well.
            If RightFS(vItemName_Bak, 1) = ")" Then
                Select Case vPriceCap1
                    Case _T("例", ""), _T("小", "")
                        vPriceCap1 = ""
                End Select
            End If

            vItemName = vItemName_Bak
            ' The service type is added in brackets unless it is switched off or the table name
            ' starts with one of the three takeout or delivery prefixes.
            If vServType <> "" Then
                If mvChkNoServType <> "Y" Then
                    Select Case LeftFS(vTblName, 2)
                        Case _T("外賣", ""), _T("外帶", ""), _T("外送", "")
                        Case Else
                            If mvChkNoServType <> "Y" Then
                                vItemName = vItemName & "[" & vServType & "]"
                            End If
                    End Select
                End If
            End If

            If vItemType = "ND" Or vTypeNo >= 100 Then
                vItemName = vItemName & "*" & "ND"
            End If

            ' A row from a different OrderPID than the last printed one starts a merged-table
            ' marker line followed by an ESC "d" feed, and mvOrderPID then follows the new group.
            If vOrderPID <> mvOrderPID Then
                vMsg = " ." & _T("併單桌", "") & ":" & vOrderPID & "."
                vMsg = Chr(Len(vMsg) Mod 256) & Chr(Len(vMsg) \ 256) & vMsg
                EP_Put(vCPrinter, vPortHnd, vMsg)

                vData = ESC & Chr(100) & Chr(1)
                vData = Chr(Len(vData) Mod 256) & Chr(Len(vData) \ 256) & vData
                EP_Put(vCPrinter, vPortHnd, vData)

                mvOrderPID = vOrderPID
            End If

            ' Zero-quantity rows are never printed or counted; the merged-table marker above is
            ' still printed for them.
            If vQty = 0 Then GoTo Skip_PrintItem
            '### 計算數量及金額, 例料不計算再內
            Select Case vItemType
                ' In skip mode a zero-priced item of these types takes its price from the numeric
                ' MenuItem Remark; e.g. Remark 50 and Qty 2 give Price 50 and Amt 100, while a
                ' Remark of 0 or a missing row keeps the zero price.
                Case "S1", "SN"
                    '### 一般扣乘
                    If msPrintCheckSkip = "Y" And vPrice = 0 Then
                        vTotalPrice = 0
                        vSQL = "Select Remark From MenuItem"
                        vSQL = vSQL & " Where ItemName = " & QuotStr(vItemName_Bak, False)
                        vSQL = vSQL & "   And TypeNo = " & Val(vTypeNo)
                        vRsOrderH = goFC.Execute(vSQL, 0)
                        If vRsOrderH.EOF = False Then
                            vTotalPrice = Val(vRsOrderH("Remark") & "")
                            If vTotalPrice > 0 Then
                                vPrice = vTotalPrice
                                vAmt = vPrice * vQty
                            End If
                        End If
                    End If
                ' These types are printed indented with " -" and counted in the quantity total; in
                ' skip mode zero-amount rows and priced rows whose name starts with "^" are left
                ' out.
                Case "S2", "S3", "SX"
                    '### 不計算數量及金額
                    If msPrintCheckSkip = "Y" Then
                        If Val(vAmt) = 0 Then GoTo Skip_PrintItem
                        If vPrice > 0 And LeftFS(vItemName_Bak, 1) = "^" Then
                            GoTo Skip_PrintItem
                        End If
                    End If
                    vItemName = " -" & vItemName
                    vTotalItemQty = vTotalItemQty + vQty
                ' These types are shown in parentheses and are not added to the item quantity
                ' total.
                Case "A1", "T1", "AN", "TN"
                    If msPrintCheckSkip = "Y" And Val(vAmt) = 0 Then GoTo Skip_PrintItem
                    vItemName = " (" & vItemName & ")"
                ' NT items add their amount to vTotalNTAmt and their quantity to the item count.
                Case "NT"
                    '不打折品項需加總
                    vTotalNTAmt = vTotalNTAmt + vAmt
                    vTotalItemQty = vTotalItemQty + vQty
                Case Else
                    vTotalItemQty = vTotalItemQty + vQty
            End Select

            vRemark1 = ""
            '支出菜款顯示 2015/06/11
            If vPrice < 0 Then
                ' With the no-deduct-detail flag, a deduction not tied to a kitchen type and not
                ' named with the expense prefix is only summed and not printed.
                If mvChkNoDeductDetail = "Y" And vRefKPType = "" _
                   And LeftFS(vItemName_Bak, 2) <> _T("支出", "") Then
                    vTotalDAmt = vTotalDAmt + Val(vAmt)
                    GoTo Skip_PrintItem
                End If

                ' In sort mode the grouped row has no single Remark, so the ungrouped ORDERI rows
                ' with the same order, name and price are read again to sum their amounts and join
                ' their remarks.
                If msPrintCheckSort = "Y" Then
                    vSQL = "Select Remark, Amt "
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                    vSQL = vSQL & "   AND OrderPID = " & QuotStr(vOrderPID, False)
                    vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName_Bak, False)
                    vSQL = vSQL & "   AND Price = " & Val(vPrice)
                    vSQL = vSQL & " order by OrderTime"
                    vRsOrderH = goFC.Execute(vSQL, 0)
                    Do While vRsOrderH.EOF = False
                        ' Rows named exactly as the expense caption and the item types IA, NS, SN
                        ' and SX add nothing to the deduction total, though their remarks are
                        ' still shown.
                        If vItemName_Bak <> _T("支出", "") Then
                            Select Case vItemType
                                Case "IA", "NS", "SN", "SX"
                                Case Else
                                    vTotalDAmt = vTotalDAmt + Val(vRsOrderH("Amt") & "")
                            End Select
                        End If
                        vRemark1 = vRemark1 & vRsOrderH("Remark")
                        vRsOrderH.MoveNext()
                    Loop
                Else
                    If vItemName_Bak <> _T("支出", "") Then
                        Select Case vItemType
                            Case "IA", "NS", "SN", "SX"
                            Case Else
                                vTotalDAmt = vTotalDAmt + vAmt
                        End Select
                    End If
                    vRemark1 = vRs1("Remark") & ""
                End If
                If vRemark1 <> "" Then
                    vItemName = vItemName & "[" & vRemark1 & "]"
                End If
            Else
                ' For normal items remarks are shown only with the item-remark flag, gathered the
                ' same way as for deductions.
                If msPrintCheckItemRemark = "Y" Then
                    If msPrintCheckSort = "Y" Then
                        vSQL = "Select Remark, Amt "
                        vSQL = vSQL & " From ORDERI"
                        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                        vSQL = vSQL & "   AND OrderPID = " & QuotStr(vOrderPID, False)
                        vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName_Bak, False)
                        vSQL = vSQL & "   AND Price = " & Val(vPrice)
                        vSQL = vSQL & " order by OrderTime"
                        vRsOrderH = goFC.Execute(vSQL, 0)
                        Do While vRsOrderH.EOF = False
                            vRemark1 = vRemark1 & vRsOrderH("Remark")
                            vRsOrderH.MoveNext()
                        Loop
                    Else
                        vRemark1 = vRs1("Remark") & ""
                    End If

                    If vRemark1 <> "" Then
                        vItemName = vItemName & "[" & vRemark1 & "]"
                    End If
                End If
            End If

            vItemNamePrice = ""
            ' A zero amount on a non-negative price is printed as complimentary: name, optional
            ' caption, quantity and, unless hidden, quantity times price, e.g. Qty 2 at Price 30
            ' gives " x2(60)".
            If vPrice >= 0 And vAmt = 0 And vQty <> 0 Then  '0元時計算實際金額(只計算未打折品項)
                '印出零元時 離其預估的金額 2007/06/15
                vPriece = vQty * vPrice
                vItemNamePrice = ""
                If vPriceCap1 = "" Then
                    vItemNamePrice = vItemNamePrice & vItemName
                Else
                    vItemNamePrice = vItemNamePrice & vItemName & "-" & vPriceCap1
                End If
                If mvPrintCheckNoFreeAmt = "Y" Then
                    vItemNamePrice = vItemNamePrice & " x" & vQty
                Else
                    vItemNamePrice = vItemNamePrice & " x" & vQty & "(" & vPriece & ")"
                End If
                ' The complimentary text takes 32 columns and the caption 5 more after a space.
                If LenB(vItemNamePrice) <= 32 Then
                    vMsg = FixLenLeft(vItemNamePrice, 32)
                    vMsg = vMsg & " " & FixLenRight(_T("招待", ""), 5)
                    EP_Line(vCPrinter, vPortHnd, vMsg)
                Else
                    vMsg = FixLenLeft(vItemNamePrice, 32)
                    vMsg = vMsg & " " & FixLenRight(_T("招待", ""), 5)
                    EP_Line(vCPrinter, vPortHnd, vMsg)
                End If
            Else
                ' A market-price caption shows the actual price in parentheses instead of the
                ' caption text.
                If vPriceCap1 = "" Then
                    vItemNamePrice = vItemNamePrice & vItemName
                ElseIf vPriceCap1 = _T("時價", "") Then
                    vItemNamePrice = vItemNamePrice & vItemName & "(" & vPrice & ")"
                Else
                    vItemNamePrice = vItemNamePrice & vItemName & "-" & vPriceCap1
                End If
                vItemNamePrice = vItemNamePrice & " x" & vQty

                ' Short lines get the name padded to 30 columns and the amount right-aligned in 7;
                ' longer ones print the full name and put the amount on the next line after 31
                ' spaces so it stays in the same column.
                If LenB(vItemNamePrice) <= 30 Then
                    vMsg = FixLenLeft(vItemNamePrice, 30)
                    vMsg = vMsg & " " & FixLenRight(FormatFS(vAmt, gAmtFmt), 7)
                    EP_Line(vCPrinter, vPortHnd, vMsg)
                Else
                    vMsg = vItemNamePrice
                    EP_Line(vCPrinter, vPortHnd, vMsg)

                    vMsg = Space(31) & FixLenRight(FormatFS(vAmt, gAmtFmt), 7)
                    EP_Line(vCPrinter, vPortHnd, vMsg)
                End If
            End If
' Skipped rows jump here so the recordset still advances and the loop cannot repeat a row.
Skip_PrintItem:

            vRs1.MoveNext()
        Loop

        ' The rows left out of the sorted query, nonzero price with zero amount, are printed here
        ' as complimentary lines, grouped by order, name, price caption, service type and price.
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
            vRs1 = goFC.Execute(vSQL, 0)
            Do While vRs1.EOF = False

                vItemName_Bak = vRs1("ItemName") & ""
                vPriceCap1 = vRs1("PriceCap") & ""
                vQty = Val(vRs1("Qty") & "")
                vPrice = Val(vRs1("Price") & "")

                ' The value in parentheses is quantity times list price, e.g. Qty 3 at Price 40
                ' prints (120).
                vPriece = vQty * vPrice

                ' These lines use the stored ItemName only, without service type, remarks or ND
                ' markers.
                If vQty = 0 Then GoTo Skip_PrintItem_None
                vItemNamePrice = ""
                If vPriceCap1 = "" Then
                    vItemNamePrice = vItemNamePrice & vItemName_Bak
                Else
                    vItemNamePrice = vItemNamePrice & vItemName_Bak & "-" & vPriceCap1
                End If
                If mvPrintCheckNoFreeAmt = "Y" Then
                    vItemNamePrice = vItemNamePrice & " x" & vQty
                Else
                    vItemNamePrice = vItemNamePrice & " x" & vQty & "(" & vPriece & ")"
                End If
                If LenB(vItemNamePrice) <= 32 Then
                    vMsg = FixLenLeft(vItemNamePrice, 32)
                    vMsg = vMsg & " " & FixLenRight(_T("招待", ""), 5)
                    EP_Line(vCPrinter, vPortHnd, vMsg)
                Else
                    vMsg = FixLenLeft(vItemNamePrice, 32)
                    vMsg = vMsg & " " & FixLenRight(_T("招待", ""), 5)
                    EP_Line(vCPrinter, vPortHnd, vMsg)
                End If
Skip_PrintItem_None:

                vRs1.MoveNext()
            Loop
        End If

        'Begin: 正常字型 
        vData = ESC & Chr(33) & Chr(0)
        EP_Put(vCPrinter, vPortHnd, vData)

        vData = FS & Chr(33) & Chr(0)
        EP_Put(vCPrinter, vPortHnd, vData)

        vMsg = "--------------------------------------"
        EP_Line(vCPrinter, vPortHnd, vMsg)

        ' The item quantity total is printed only when chkCountItem under AP7/WS is "Y".
        If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
            vMsg = "                  <" & _T("合計", "") & ": " & vTotalItemQty & _T("份", "") & ">"
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        ' vTotalDAmt holds the summed negative deduction amounts, so subtracting it adds them
        ' back: OrderAmt 900 with deductions of -100 prints a consumption amount of 1000.
        If vTotalDAmt <> 0 Then
            vMsg = _T("消費額", "") & ": " & FixLenRight(Format(vOrderAmt - vTotalDAmt, gAmtFmt), 8) & _T("元", "")
            EP_Line(vCPrinter, vPortHnd, vMsg)
        Else
            vMsg = _T("消費額", "") & ": " & FixLenRight(Format(vOrderAmt, gAmtFmt), 8) & _T("元", "")
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        ' The service charge line is printed only for a positive amount.
        If Val(vServCharge) > 0 Then
            vMsg = FixLenRight(Format(vServCharge, gAmtFmt), 8) & _T("元", "")
            vMsg = _T("服務費", "") & ": " & vMsg
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        ' The deduction total line appears only when some deduction was summed above.
        If vTotalDAmt <> 0 Then
            vMsg = _T("抵扣額", "") & ": " & FixLenRight(Format(vTotalDAmt, gAmtFmt), 8) & _T("元", "")
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        ' The discount is shown as a negative amount; the bill Remark is added in angle brackets
        ' unless chkNoDiscountNote is "Y" or the remark is empty.
        If Val(vDiscount) > 0 Then
            If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then
                vMsg = FixLenRight("-" & Format(vDiscount, gAmtFmt), 8) & _T("元", "") & " "
                vMsg = _T("折扣額", "") & ": " & vMsg
            Else
                If vRemark = "" Then
                    vMsg = FixLenRight("-" & Format(vDiscount, gAmtFmt), 8) & _T("元", "") & " "
                Else
                    vMsg = FixLenRight("-" & Format(vDiscount, gAmtFmt), 8) & _T("元", "") & "  " & "<" & vRemark & ">"
                End If
                vMsg = "折扣額: " & vMsg
            End If
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        If Val(vTax) > 0 Then
            vMsg = FixLenRight(Format(vTax, gAmtFmt), 8) & _T("元", "") & " "
            vMsg = mvTaxCap & ":" & vMsg
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        ' DeductAmt is always formatted as whole numbers with thousands separators, not with
        ' gAmtFmt; with check type "4" the member balance loaded above is appended.
        If Val(vDeductAmt) <> 0 Then
            vMsg = FixLenRight(Format(vDeductAmt, "#,##0"), 8) & _T("元", "") & " "
            vMsg = gvDeductAmtCap & ": " & vMsg

            If gvCustCheckType = "4" Then
                vMsg = vMsg & ", " & _T("餘額", "") & ": " & Format(vTBonusAmt, "#,##0")
            End If
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        ' A member top-up bill with check type "4" also shows the balance after the top-up, taken
        ' from the same member lookup.
        If vTblName = _T("會員加值", "") Then
            If gvCustCheckType = "4" Then
                vMsg = _T("加值後餘額", "") & ": " & Format(vTBonusAmt, "#,##0")
                EP_Line(vCPrinter, vPortHnd, vMsg)
            End If
        End If

        vMsg = ""
        EP_Line(vCPrinter, vPortHnd, vMsg)

        '--- 倍寬倍高 ---
        vData = ESC & Chr(33) & Chr(16)
        vData = Chr(Len(vData) Mod 256) & Chr(Len(vData) \ 256) & vData
        EP_Put(vCPrinter, vPortHnd, vData)

        vData = FS & Chr(33) & Chr(12)
        vData = Chr(Len(vData) Mod 256) & Chr(Len(vData) \ 256) & vData
        EP_Put(vCPrinter, vPortHnd, vData)

        vMsg = _T("總金額", "") & ":" & Format(vCheckAmt, gAmtFmt) & _T("元", "")
        vMsg = FixLenRight(vMsg, 32)
        EP_Line(vCPrinter, vPortHnd, vMsg)

        '--- 正常字型 ---
        vData = ESC & Chr(33) & Chr(0)
        vData = Chr(Len(vData) Mod 256) & Chr(Len(vData) \ 256) & vData
        EP_Put(vCPrinter, vPortHnd, vData)

        vData = FS & Chr(33) & Chr(0)
        vData = Chr(Len(vData) Mod 256) & Chr(Len(vData) \ 256) & vData
        EP_Put(vCPrinter, vPortHnd, vData)

        ' The change text is printed only when the change flag is on and the caller passed one.
        If msPrintCheckChange = "Y" Then
            If pvChangeMsg = "" Then
                vChangeMsg = ""
            Else
                vChangeMsg = pvChangeMsg
            End If
            If vChangeMsg <> "" Then
                vData = vChangeMsg
                EP_Put(vCPrinter, vPortHnd, vData)
            End If
        End If

        vMsg = ""
        EP_Line(vCPrinter, vPortHnd, vMsg)
        vBarCodeNo = "" : vBarCodeH = ""
        ' The barcode setting is split into a three-character header and the part from the fifth
        ' character on, e.g. "SK2:12345" gives "SK2" and "12345"; the fourth character is not
        ' used.
        If vBarCode <> "" Then
            vBarCodeH = Mid(vBarCode, 1, 3)
            vBarCodeNo = Mid(vBarCode, 5)
        End If

        If vBarCode <> "" Then
            ' EscBarCode receives the header, the code part, the bill amount and the check number
            ' and prints with the same port handle.
            Call EscBarCode(vPortHnd, vBarCodeH, vBarCodeNo, vCheckAmt, pvCheckNo)
            vMsg = ""
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        '2016/2/26 現金、會員卡、自訂代碼金額印出
        Dim vPayName1 As String, vPayName2 As String, vPayName3 As String, vPayName4 As String
        vPayName1 = "" : vPayName2 = "" : vPayName3 = "" : vPayName4 = ""
        vMsg = ""
        ' The payment breakdown is printed for pay type "X", or for any other pay type when cash
        ' was also taken; nonzero cash and positive PayAmt1 to PayAmt4 are listed with names from
        ' getMainPayType.
        If vPayType = "X" Then
            Call getMainPayType(vPayName1, vPayName2, vPayName3, vPayName4)
            vMsg = "  ("
            ' The opening bracket and the amounts are sent with EP_Put and only the closing
            ' bracket with EP_Line.
            EP_Put(vCPrinter, vPortHnd, vMsg)
            vMsg = ""
            If vCashAmt <> 0 Then
                vMsg = vMsg & _T("現金", "") & ":" & Format(vCashAmt, gAmtFmt) & " "
            End If
            If vPayAmt1 > 0 Then
                vMsg = vMsg & vPayName1 & ":" & Format(vPayAmt1, gAmtFmt) & " "
            End If
            If vPayAmt2 > 0 Then
                vMsg = vMsg & vPayName2 & ":" & Format(vPayAmt2, gAmtFmt) & " "
            End If
            If vPayAmt3 > 0 Then
                vMsg = vMsg & vPayName3 & ":" & Format(vPayAmt3, gAmtFmt) & " "
            End If
            If vPayAmt4 > 0 Then
                vMsg = vMsg & vPayName4 & ":" & Format(vPayAmt4, gAmtFmt)
            End If
            EP_Put(vCPrinter, vPortHnd, vMsg)
            vMsg = ")"
            EP_Line(vCPrinter, vPortHnd, vMsg)
        ElseIf vPayType <> "" And vCashAmt <> 0 Then
            Call getMainPayType(vPayName1, vPayName2, vPayName3, vPayName4)
            vMsg = "  ("
            EP_Put(vCPrinter, vPortHnd, vMsg)
            vMsg = ""
            If vCashAmt <> 0 Then
                vMsg = vMsg & _T("現金", "") & ":" & Format(vCashAmt, gAmtFmt) & " "
            End If
            If vPayAmt1 > 0 Then
                vMsg = vMsg & vPayName1 & ":" & Format(vPayAmt1, gAmtFmt) & " "
            End If
            If vPayAmt2 > 0 Then
                vMsg = vMsg & vPayName2 & ":" & Format(vPayAmt2, gAmtFmt) & " "
            End If
            If vPayAmt3 > 0 Then
                vMsg = vMsg & vPayName3 & ":" & Format(vPayAmt3, gAmtFmt) & " "
            End If
            If vPayAmt4 > 0 Then
                vMsg = vMsg & vPayName4 & ":" & Format(vPayAmt4, gAmtFmt)
            End If
            EP_Put(vCPrinter, vPortHnd, vMsg)
            vMsg = ")"
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        If vCustNO <> "" Then
            ' A signature line is printed only for bills labelled as mixed payment or
            ' company-treat, masking long card numbers in the same way as above.
            If mvPayTypeDscp = "(" & _T("複式", "") & ")" Or mvPayTypeDscp = "(" & _T("公司招待", "") & ")" Then
                If Len(vCustNO) >= 16 And vPayType <> "" Then
                    vMsg = " SIGN:[XXXX-XXXX-XXXX-" & RightFS(vCustNO, 4) & "] "
                Else
                    vMsg = " SIGN:[" & vCustNO & "] "
                End If
                EP_Line(vCPrinter, vPortHnd, vMsg)
            End If
        End If

        If gsBatchKey <> "" Then
            vMsg = ""
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        ' The main slip remark is always sent, so an empty remark still gives an empty line; the
        ' four extra remarks are indented and printed only when set.
        vMsg = mvSlipRemark
        EP_Line(vCPrinter, vPortHnd, vMsg)

        If mvSlipRemark1 <> "" Then
            vMsg = "  " & mvSlipRemark1
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If
        If mvSlipRemark2 <> "" Then
            vMsg = "  " & mvSlipRemark2
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If
        If mvSlipRemark3 <> "" Then
            vMsg = "  " & mvSlipRemark3
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If
        If mvSlipRemark4 <> "" Then
            vMsg = "  " & mvSlipRemark4
            EP_Line(vCPrinter, vPortHnd, vMsg)
        End If

        vData = FS & "S" & Chr(0) & Chr(0)
        vData = Chr(Len(vData) Mod 256) & Chr(Len(vData) \ 256) & vData
        EP_Put(vCPrinter, vPortHnd, vData)

        ' ESC "d" feeds five lines so the last printed text clears the cutter.
        vData = ESC & "d" & Chr(5)
        vData = Chr(Len(vData) Mod 256) & Chr(Len(vData) \ 256) & vData
        EP_Put(vCPrinter, vPortHnd, vData)

        ' An extra cut command is sent when the 455 cut flag is on or when the barcode header is
        ' "SK2".
        If mvChkPrintCheck455Cut = "Y" Then
            vData = GS & "V" & Chr(1)
            vData = Chr(Len(vData) Mod 256) & Chr(Len(vData) \ 256) & vData
            EP_Put(vCPrinter, vPortHnd, vData)
        Else
            Select Case vBarCodeH
                Case "SK2"
                    vData = GS & "V" & Chr(1)
                    vData = Chr(Len(vData) Mod 256) & Chr(Len(vData) \ 256) & vData
                    EP_Put(vCPrinter, vPortHnd, vData)
            End Select
        End If

        '切斷紙
        vData = GS & "VB" & Chr(0)
        EP_Put(vCPrinter, vPortHnd, vData)
        DoEvents()

        ' Reached also after errors that ErrHand resumed from, so True means the sequence ran to
        ' the end.
        PrintCheckESC = True

' Both the early exits and the normal path close the port here; errors are ignored from this point
' so a failed close cannot loop back into ErrHand.
PrintOK:

        On Error Resume Next
        EP_Close(vCPrinter, vPortHnd)

        Exit Function
ErrHand:
        ' After logging, Resume Next continues with the statement after the one that failed, so
        ' one bad field or query does not stop the rest of the bill.
        ErrorProc("frmTM88_PrintCheckESC")
        Resume Next
    End Function

End Class
