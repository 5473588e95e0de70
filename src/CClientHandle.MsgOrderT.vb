' Turns one order message into rows of the PO_H (header) and PO_I (item) tables, or cancels
' existing orders when the header type is DEL. MsgOrderT parses the header, replaces or rejects an
' order number that is already stored, writes the header, then writes each item line. For each
' item it calls getItemInfo to fill category and kitchen type from the menu tables, and calls
' AddS2Item to expand set items into sub-lines. All work goes through the shared connection mCnt
' and the log file msLogFile. Option Compare Text makes the order-type comparisons and Select Case
' below case-insensitive.
Option Compare Text

Partial Public Class CClientHandle
    Implements IDisposable

    ''' <summary>
    ''' Returns psAPID &amp; psCmdType, then an eight-digit code, then a message. The code is
    ''' 00000000 on success, followed by the order number or the cancel note; 90000000 for a header
    ''' that is too short; 99000000 for other failures. psCmd is the header segment, the item
    ''' segments and a final count, separated by ";", with fields inside a segment separated by "|".
    ''' </summary>
    Private Function MsgOrderT(psAPID As String, psCmdType As String, psCmdVer As String, psCmd As String) As String
        On Error GoTo ErrorHandler
        Dim sArrCmd() As String
        Dim sArrData() As String
        Dim nDataCnt As Integer, nDataCmd As Integer
        Dim nCnt As Integer
        Dim sErr As String = ""
        Dim rsTmp As ADODB.Recordset
        nDataCmd = 0
        Dim sMsg As String
        Dim sNotify As String

        Dim sRet As String = ""
        Dim sSql As String

        ' For "H;A;B;2", Split gives four elements and UBound is 3. nCnt 1 and 2 count two item
        ' segments, and nCnt 3 reads the count 2, so the totals match. A mismatch is only logged
        ' and processing continues. An empty psCmd leaves the loop unrun and yields the 90 code,
        ' because the empty header falls to Case Else with too few fields.
        sArrCmd = Split(psCmd, ";")
        For nCnt = 1 To UBound(sArrCmd)
            If nCnt < UBound(sArrCmd) Then
                nDataCmd += 1
            Else
                '最後一筆為筆數
                nDataCnt = Val(sArrCmd(nCnt))
            End If
        Next
        '檢查總筆數和實際收到的是否相同
        If nDataCmd <> nDataCnt Then
            sErr = _T("主機接收到的筆數不對", "")
            WriteLog(sErr, Me.msLogFile)
        End If

        '開始判斷資料類型
        sErr = ""
        sArrData = Split(sArrCmd(0), "|")

        Dim sOrderDate As String
        Dim sOrderNo As String
        Dim sShipdate As String
        Dim sShipTime As String
        Dim sCustName As String
        Dim sShipCustName As String
        Dim nAmt As Double
        Dim nPayedAmt As Double
        Dim sRemark As String
        Dim sAreaCode As String
        Dim sVIPNo As String
        Dim sUBNo As String
        Dim sMTOrderType As String, sOrderType As String
        Dim sPayType As String
        Dim sShipTerm As String
        Dim sTel1 As String
        Dim sShipAddr As String
        Dim sMTShipDate As String
        Dim sStoreID As String

        sOrderType = sArrData(0)
        Select Case sOrderType
            Case "MT"
                ' An MT header needs at least ten fields to pass this check. The reads below go up
                ' to index 18, so a shorter header raises an error, which the handler reports as
                ' code 99.
                If UBound(sArrData) < 9 Then
                    sErr = "Header資料欄位錯誤"
                    sRet = psAPID & psCmdType & "90000000" & sErr
                    WriteLog(sErr, Me.msLogFile)
                    Return sRet
                End If

                sOrderNo = sArrData(1)
                sOrderDate = sArrData(2)
                sShipdate = sArrData(3)
                sShipTime = sArrData(4)
                sCustName = sArrData(5)
                sShipCustName = sArrData(6)
                nAmt = Val(sArrData(7))
                nPayedAmt = Val(sArrData(8))
                sRemark = sArrData(9)
                ' For MT, the stored order type comes from field 10, not from the MT tag.
                sMTOrderType = sArrData(10)
                sAreaCode = sArrData(11)
                sVIPNo = sArrData(12)
                sShipAddr = sArrData(13)
                sTel1 = sArrData(14)
                sUBNo = sArrData(15)
                sPayType = sArrData(16)
                sShipTerm = sArrData(17)
                sStoreID = sArrData(18)

            Case "DEL"
                If UBound(sArrData) < 1 Then
                    sErr = "Header資料欄位錯誤"
                    sRet = psAPID & psCmdType & "90000000" & sErr
                    WriteLog(sErr, Me.msLogFile)
                    Return sRet
                End If
                ' The ship-date filter is used only when the header has at least four fields and
                ' field 3 is not empty.
                If UBound(sArrData) > 2 Then
                    sShipdate = sArrData(3)
                Else
                    sShipdate = ""
                End If
                sOrderNo = sArrData(1)
                '取消訂單
                sSql = "update po_h set status = '已取消' "
                ' LIKE with a trailing % cancels every order whose number starts with the given
                ' one, so "A12" also matches "A123". The DEL path returns code 00 without checking
                ' how many rows changed.
                sSql = sSql & " where OrderNo like " & QuotStr(sOrderNo & "%", False)
                If sShipdate <> "" Then
                    sSql = sSql & " And ShipDate = " & QuotStr(sShipdate, False)
                End If
                Me.mCnt.Execute(sSql)

                sMsg = "訂單取消:" & sOrderNo & "/" & sShipdate
                WriteLog(sMsg, Me.msLogFile)
                sRet = psAPID & psCmdType & "00000000" & sMsg
                Return sRet
            Case Else
                ' Every other type (UE, FP, IL, OO and so on) uses this shorter layout with nine
                ' required fields after the tag. Customer name, area, VIP number, pay type and
                ' ship term are not read here.
                If UBound(sArrData) < 9 Then
                    sErr = "Header資料欄位錯誤"
                    sRet = psAPID & psCmdType & "90000000" & sErr
                    WriteLog(sErr, Me.msLogFile)
                    Return sRet
                End If

                sOrderNo = sArrData(1)
                sOrderDate = sArrData(2)
                sShipdate = sArrData(3)
                sShipTime = sArrData(4)
                sShipCustName = sArrData(5)
                nAmt = Val(sArrData(6))
                nPayedAmt = Val(sArrData(7))
                sRemark = sArrData(8)
                sMTShipDate = sArrData(9)

                ' The ship address is taken from field 9.
                sShipAddr = sMTShipDate
                If UBound(sArrData) > 9 Then
                    ' Field 10 is cut to its first eight characters; fields 10 and 11 are
                    ' optional.
                    sUBNo = Left(sArrData(10), 8)
                Else
                    sUBNo = ""
                End If
                If UBound(sArrData) > 10 Then
                    sTel1 = sArrData(11)
                Else
                    sTel1 = ""
                End If
                ' These orders use the global store ID, while MT takes it from field 18.
                sStoreID = gStoreID
        End Select

        Dim poH As New PO_H
        Dim poI As New PO_I
        Dim H_Amt As Double
        Dim sTypeName As String
        Dim sTypeNo As String
        Dim sKPType As String
        Dim sIMItemCode As String
        Dim sIMItemName As String
        Dim sIMQty As Double
        Dim sIMPrice As Double
        Dim sIMAmt As Double
        Dim sIMRemark As String
        Dim sIMItemType As String
        Dim nListNo As Integer
        Dim sDate As String
        Dim bRes As Boolean
        Dim sMenuItemName As String
        Dim sMenuItemType As String


        ' Tells listeners which order is being processed before any database change.
        sNotify = msThreadID & _T("處理訂單", "") & ":" & sOrderNo
        RaiseEvent NotifyEvent(sNotify)

        sSql = "Select * from PO_H "
        sSql = sSql & " Where OrderNo = " & QuotStr(sOrderNo, False)
        rsTmp = Me.mCnt.Execute(sSql)

        ' An existing MT order is replaced: its header and all its items are deleted and then
        ' rebuilt. Any other type with an existing number fails with code 99 and leaves the stored
        ' order untouched.
        If Not rsTmp.EOF Then
            If sOrderType = "MT" Then
                '刪除以前的訂單
                sSql = "Delete From PO_H Where OrderNo = " & QuotStr(sOrderNo, False)
                Me.mCnt.Execute(sSql)

                sSql = "Delete From PO_I Where OrderNo = " & QuotStr(sOrderNo, False)
                Me.mCnt.Execute(sSql)

                sNotify = "APP重複轉入訂單號, 舊訂單資料刪除 " & sOrderNo
                WriteLog(sNotify, Me.msLogFile)
            Else
                sNotify = "訂單號已存在: " & sOrderNo
                sErr = sNotify
                WriteLog(sNotify, Me.msLogFile)
                GoTo ErrorHandlerEnd
            End If
        End If
        poH.SourceID = sStoreID
        poH.OrderNo = sOrderNo
        poH.OrderDate = sOrderDate
        poH.ShipDate = sShipdate
        poH.ShipTime = sShipTime
        ' The ship customer name is cut to 40 characters.
        poH.ShipCustName = Mid(sShipCustName, 1, 40)
        poH.ShipAddr = sShipAddr
        poH.Amt = nAmt '訂單金額 "num(10,2)"
        poH.PayedAmt = nPayedAmt
        poH.Remark = sRemark  '訂單備註
        ' UE and FP get a fixed customer name and a delivery ship term. The other branches copy
        ' the parsed customer name and ship term, which are only read from MT headers.
        If sOrderType = "UE" Then
            poH.OrderType = sOrderType
            poH.CustName = "Uber Eats"
            poH.ShipTerm = "外送"
        ElseIf sOrderType = "FP" Then
            poH.OrderType = sOrderType
            poH.CustName = "FoodPanda"
            poH.ShipTerm = "外送"
        ElseIf sOrderType = "MT" Then
            poH.OrderType = sMTOrderType '服務類別
            poH.CustName = sCustName '顧客名稱 (MT:只有會員碼)
            poH.ShipTerm = sShipTerm
        ElseIf sOrderType = "IL" Then
            poH.OrderType = sOrderType '服務類別
            poH.CustName = sCustName '顧客名稱 (MT:只有會員碼)
            poH.ShipTerm = sShipTerm
        ElseIf sOrderType = "OO" Then
            poH.OrderType = sOrderType '服務類別
            poH.CustName = sCustName '顧客名稱 (MT:只有會員碼)
            poH.ShipTerm = sShipTerm
        Else
            poH.OrderType = sOrderType '服務類別
            poH.CustName = sCustName '顧客名稱 (MT:只有會員碼)
            poH.ShipTerm = sShipTerm
        End If
        poH.AreaCode = sAreaCode  '區域
        poH.VIPNo = sVIPNo '會員卡號(IL)
        poH.Addr = "" '送貨地址
        poH.ShipAddr = sShipAddr '送貨地址
        poH.TEL1 = sTel1        '顧客電話
        poH.TEL2 = ""        '顧客電話
        poH.UBNo = sUBNo    '統一編號
        poH.INVCustName = ""    '發票抬頭名稱
        poH.INVType = ""   '發票類別
        poH.PayType = sPayType   '付款類別
        poH.ShipTEL1 = ""   '送貨電話
        poH.ShipTEL2 = ""    '送貨電話2
        poH.Discount = "" '折扣說明"
        ' MiscAmt is set as the string "0" and Discount as an empty string.
        poH.MiscAmt = "0" '其他金額"
        poH.INVMark = ""   '發票備註
        poH.Status = ""   '訂單狀態
        poH.POSID = gPOSID   '開單機號
        poH.UserID = "LorraTix" '開單人員
        poH.UpdUserID = ""
        poH.StoreID = sStoreID
        ' If the header insert fails, no items are written and the message returns code 99.
        bRes = poH.AddNew(mCnt)
        If bRes = False Then
            sNotify = "新增訂單主檔失敗" & poH.OrderNo
            sErr = sNotify
            WriteLog(sNotify, Me.msLogFile)
            GoTo ErrorHandlerEnd
        End If

        ' poI is reused for every item line. Fields not reassigned inside the loop keep the value
        ' from the previous line.
        poI.TypeName = sOrderType '商品大類
        ' These header-derived fields are set once before the loop and stay the same for all item
        ' lines.
        poI.TypeNo = 99 '商品大類
        poI.AreaCode = poH.AreaCode  '區域
        poI.OrderDate = poH.OrderDate
        poI.OrderNo = poH.OrderNo
        poI.OrderType = poH.OrderType
        poI.PayType = poH.PayType
        poI.POSID = poH.POSID
        poI.ShipDate = poH.ShipDate
        poI.ShipTime = poH.ShipTime
        poI.SourceID = poH.SourceID '來源店號
        poI.StoreID = poH.StoreID
        poI.DelMark = ""  '刪除註記
        poI.UpdUserID = ""
        poI.UserID = ""
        poI.PriceCap = ""
        poI.PriceType = "1"

        H_Amt = 0
        ' The last segment is the count, so it is excluded. ListNo counts the segments, which
        ' leaves gaps where lines are skipped, and continues after a set's sub-items.
        For nCnt = 1 To UBound(sArrCmd) - 1
            nListNo += 1
            poI.ListNo = nListNo
            sArrData = Split(sArrCmd(nCnt), "|")
            ' An item needs at least six fields (code, name, qty, price, amount, remark); field 6,
            ' the item type, is optional.
            If UBound(sArrData) < 5 Then
                sNotify = "訂單明細資料欄位錯誤(" & poI.OrderNo & "):" & sArrCmd(nCnt)
                WriteLog(sNotify, Me.msLogFile)
                Continue For
            End If
            poI.TypeName = sOrderType '商品大類
            ' This resets the category to the order type and 99, and the kitchen type to none, so
            ' that a failed lookup does not carry over the previous line's.
            poI.TypeNo = 99 '商品大類
            poI.KPType = ""

            sIMItemCode = sArrData(0) '商品編號
            sIMItemName = sArrData(1) '品項名稱
            ' Val reads the leading number and returns 0 for text that is not numeric, so a bad
            ' quantity becomes 0 without an error.
            sIMQty = Val(Trim(sArrData(2))) '商品數量
            sIMPrice = Val(Trim(sArrData(3))) '單價
            sIMAmt = Val(Trim(sArrData(4))) '單品總額
            sIMRemark = sArrData(5) '商品備註
            sIMItemType = "" '加料類別
            If UBound(sArrData) > 5 Then
                sIMItemType = sArrData(6)
            End If

            ' The item code is limited to 20 characters, and the name and remark to 40, before
            ' storing.
            If Len(sIMItemCode) > 20 Then
                sIMItemCode = Mid(sIMItemCode, 1, 20)
            End If
            poI.ItemCode = sIMItemCode '商品編號
            poI.ItemName = Mid(sIMItemName, 1, 40) '品項名稱
            poI.Qty = sIMQty  '商品數量
            poI.Price = sIMPrice  '單價
            poI.Amt = sIMAmt  '小計
            poI.Remark = Mid(sIMRemark, 1, 40) '商品備註
            poI.ItemType = sIMItemType '加料類別

            ' The menu lookup runs only when there is an item code. A line with an empty code
            ' keeps type 99 and no kitchen type.
            If sIMItemCode <> "" Then
                bRes = getItemInfo(sIMItemCode, sTypeNo, sTypeName, sKPType, sMenuItemName, sMenuItemType, sOrderType)
                If bRes = True Then
                    poI.TypeNo = sTypeNo
                    poI.TypeName = sTypeName
                    poI.KPType = sKPType

                    '新增套餐子品項
                    If sOrderType = "IL" Then
                        poI.ItemName = sMenuItemName
                        poI.ItemType = sMenuItemType
                    End If

                    ' A menu item of type A1 that arrived marked S2 is stored as A1.
                    If sMenuItemType = "A1" And poI.ItemType = "S2" Then
                        poI.ItemType = "A1"
                    End If
                Else
                    ' For LION, an item missing from the menu still gets kitchen type K.
                    If msCustAPP = "LION" Then
                        poI.KPType = "K"
                    End If
                End If
            End If

            ' On a failed insert, the line is retried once with null characters removed from name,
            ' code and remark. Either result is only logged, and the loop moves on.
            bRes = poI.AddNew(mCnt)
            If bRes = False Then
                sNotify = "無法新增訂單明細檔(" & poI.OrderNo & "):" & sArrCmd(nCnt)
                WriteLog(sNotify, Me.msLogFile)
                poI.ItemName = Replace(poI.ItemName, vbNullChar, "")
                poI.ItemCode = Replace(poI.ItemCode, vbNullChar, "")
                poI.Remark = Replace(poI.Remark, vbNullChar, "")
                bRes = poI.AddNew(mCnt)
                If bRes = False Then
                    sNotify = "重試新增失敗"
                    WriteLog(sNotify, Me.msLogFile)
                Else
                    sNotify = "重試新增ok"
                    WriteLog(sNotify, Me.msLogFile)
                End If
            Else
                '新增套餐子品項
                If msCustAPP = "LION" And poI.ItemType = "S1" Then
                    sNotify = "AddS2Item:" & poI.ItemName
                    WriteLog(sNotify, Me.msLogFile)
                    ' AddS2Item returns the last list number it used, so the next item continues
                    ' after the sub-lines. For example, an S1 line at 3 with two sub-items uses 4
                    ' and 5, and the next line gets 6.
                    nListNo = AddS2Item(poI)
                End If
            End If
        Next

        '如果是MT, 需要增加更新時間
        If sOrderType = "MT" Then
            sDate = Format(Now(), "yyyy-MM-dd HH:mm:ss")
            sSql = "Update PO_H Set UpdDate = "
            sSql = sSql & QuotStr(sDate, False)
            sSql = sSql & " Where OrderNo = " & QuotStr(sOrderNo, False)
            Me.mCnt.Execute(sSql)

            sSql = "Update PO_I Set UpdDate = "
            sSql = sSql & QuotStr(sDate, False)
            sSql = sSql & " Where OrderNo = " & QuotStr(sOrderNo, False)
            Me.mCnt.Execute(sSql)
        End If

' Reached only by falling through after a successful run; the error paths jump to ErrorHandlerEnd
' instead. The PO_NO notice is raised only when msPrintPO is set.
ErrorHandlerExit:
        Dim sbmsg As String = "PO_NO:" & poH.OrderNo
        If msPrintPO <> "" Then
            RaiseEvent NotifyEvent(sbmsg)
        End If
        sRet = psAPID & psCmdType & "00000000" & poH.OrderNo
        Return sRet
ErrorHandlerEnd:
        ' Resume Next stops an error while building the reply from re-entering ErrorHandler.
        On Error Resume Next
        sRet = psAPID & psCmdType & "99000000" & sErr
        MsgOrderT = sRet
        Exit Function
' Any runtime error, such as an index past the end of a short header or a failed query, is
' recorded and the raw command is logged. The reply is then code 99 with whatever sErr holds at
' that moment, which may be empty.
ErrorHandler:
        ErrorSave("MsgOrderT", "")
        WriteLog(psCmd, Me.msLogFile)
        GoTo ErrorHandlerEnd
        Resume Next
    End Function


    ''' <summary>
    ''' Writes one PO_I row for each sub-item of the set line pS1Item. Sub-items are MenuItem rows
    ''' of type Q1 whose Remark equals the set's item name, and whose TypeNo is the set's own or
    ''' 2101 and above. Returns the last list number written, or the set's own number when nothing
    ''' was found or an error occurred before the end.
    ''' </summary>
    Private Function AddS2Item(pS1Item As PO_I) As Integer
        On Error GoTo ErrorHandler
        AddS2Item = pS1Item.ListNo '預設值

        Dim S2Item As New PO_I
        Dim rs As ADODB.Recordset
        Dim sSql As String
        Dim sMsg As String
        '先複製基本資料
        S2Item.AreaCode = pS1Item.AreaCode
        S2Item.DelMark = pS1Item.DelMark
        S2Item.ItemCode = ""
        S2Item.ListNo = pS1Item.ListNo
        S2Item.OrderDate = pS1Item.OrderDate
        S2Item.OrderNo = pS1Item.OrderNo
        S2Item.OrderType = pS1Item.OrderType
        S2Item.PayType = pS1Item.PayType
        S2Item.POSID = pS1Item.POSID
        S2Item.Remark = ""
        S2Item.ShipDate = pS1Item.ShipDate
        S2Item.ShipTime = pS1Item.ShipTime
        S2Item.SourceID = pS1Item.SourceID
        S2Item.StoreID = pS1Item.StoreID
        S2Item.TypeName = pS1Item.TypeName
        S2Item.TypeNo = pS1Item.TypeNo
        S2Item.UpdUserID = pS1Item.UpdUserID
        S2Item.UserID = pS1Item.UserID
        S2Item.PriceType = "1"
        S2Item.PriceCap = ""

        '取得S2子品項
        sSql = "select * from MenuItem "
        sSql = sSql & " WHERE ( TypeNo = " & pS1Item.TypeNo
        sSql = sSql & "       OR TypeNo >= 2101 ) "
        sSql = sSql & "   AND ItemType = 'Q1' "
        sSql = sSql & "   AND Remark  = " & QuotStr(pS1Item.ItemName, False)
        rs = mCnt.Execute(sSql)
        If rs.EOF Then
            WriteLog("addS2item no S2.")
            GoTo ErrorHandlerExit
        End If

        Do While rs.EOF = False
            ' Appending an empty string turns a null field into an empty string.
            S2Item.ItemName = rs.Fields("ItemName").Value & ""
            S2Item.KPType = rs.Fields("KPtype").Value & ""
            S2Item.Price = ValFS(rs.Fields("Price1").Value & "")
            ' Each sub-line uses the set's quantity, and its amount is quantity times the menu's
            ' Price1. For example, quantity 2 at price 15 gives 30.
            S2Item.Qty = pS1Item.Qty
            S2Item.Amt = S2Item.Qty * S2Item.Price
            S2Item.ItemCode = rs.Fields("ItemCode").Value & ""
            ' The number advances even when the insert below fails, so a failed sub-line still
            ' uses up a list number.
            S2Item.ListNo += 1

            sMsg = "addS2item=>" & S2Item.ItemName
            WriteLog(sMsg, Me.msLogFile)
            If S2Item.AddNew(Me.mCnt) = False Then
                '更新失敗，寫入LOG
                sMsg = "AddS2item_Fail:" & S2Item.ItemName
                WriteLog(sMsg, Me.msLogFile)

            End If
            rs.MoveNext()
        Loop
        AddS2Item = S2Item.ListNo
ErrorHandlerExit:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorSave("AddS2Item", "")
        GoTo ErrorHandlerExit
        Resume Next
    End Function

    ''' <summary>
    ''' Fills the ByRef type number, kitchen type, menu name and menu item type from the menuitem
    ''' table, then fills the type name from menutype. Returns True only when both rows are found.
    ''' If the menutype row is missing, the first four outputs are already overwritten even though
    ''' it returns False.
    ''' </summary>
    Private Function getItemInfo(pvItemCode As String, ByRef pvTypeNo As String, ByRef pvTypeName As String, ByRef pvKPType As String, _
                                 ByRef psMenuItemName As String, ByRef psMenuItemType As String, _
                                 pvOrderType As String) As Boolean
        On Error GoTo ErrorHandler
        getItemInfo = False
        Dim rsTmp As ADODB.Recordset
        Dim sSql As String
        sSql = "select typeno, kptype, itemname, itemtype from menuitem "
        sSql = sSql & " Where itemcode  = " & QuotStr(pvItemCode, False)
        ' For LION IL orders, only items whose type's menutype Remark contains IL are accepted.
        ' The same code under another type counts as not found.
        If msCustAPP = "LION" Then
            If pvOrderType = "IL" Then
                sSql = sSql & " and typeno in ( select typeno from menutype where Remark LIKE '%IL%' )"
            End If
        End If

        rsTmp = Me.mCnt.Execute(sSql)
        If rsTmp.EOF Then
            WriteLog("沒有找到MENU品項:" & pvItemCode, msLogFile)
            Exit Function
        End If
        pvTypeNo = rsTmp.Fields("typeno").Value & ""
        pvKPType = rsTmp.Fields("kptype").Value & ""
        psMenuItemName = rsTmp.Fields("itemname").Value & ""
        psMenuItemType = rsTmp.Fields("itemtype").Value & ""

        sSql = "select typeno, typename from menutype "
        sSql = sSql & " Where typeno  = " & QuotStr(pvTypeNo, False)
        rsTmp = Me.mCnt.Execute(sSql)
        If rsTmp.EOF Then
            Exit Function
        End If
        pvTypeName = rsTmp.Fields("typename").Value & ""
        getItemInfo = True
ErrorHandlerExit:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ' Errors are recorded and the function returns False, the value set at its start.
        ErrorSave("fmTCPSrv_getItemInfo", "")
        GoTo ErrorHandlerExit
        Resume Next
    End Function

End Class
