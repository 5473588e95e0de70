Option Compare Text
Imports System.Net.Sockets
Imports ADODB
Partial Public Class CClientHandle
    Implements IDisposable

    ''' <summary>
    ''' Handles one table-service order command. psCmd is split on ";" into a tab-separated header
    ''' (field 2 table name, 3 customer count, 4 amount, 5 user, 6 POS ID) and item lines (1 type
    ''' number, 2 name, 3 item type, 4 price, 5 quantity, 6 amount, 7 price type, 8 price cap, 11
    ''' delete mark, 12 remark, 13 code, 14 kitchen type, optional 15 store). Every reply is psAPID,
    ''' psCmdType, an 8-character status and text. All checks run before any order row is written.
    ''' </summary>
    Private Function MsgOrderC1(ByVal psAPID As String,
                ByVal psCmdType As String, ByVal psCmdVer As String,
                ByVal psCmd As String,
                          ByRef pSock As NetworkStream) As String
        ' Any runtime error, such as a header with too few tab fields for the indexes below, jumps
        ' to ErrOne, which logs and then replies through errHandle.
        On Error GoTo ErrOne
        Dim lsCmds() As String
        Dim K As Integer, J As Integer
        Dim lc() As String
        Dim lb As Boolean, mvQty As Decimal
        Dim liCnt As Integer
        Dim ldTMP As Date
        Dim liSQty As Decimal
        Dim liCustMax As Integer
        Dim liMaxQty As Decimal, liMaxItems As Integer
        Dim sTMP As String
        Dim rs As ADODB.Recordset
        Dim sRetMsg As String
        Dim mvItem As String, mvLastOrdTime As String
        Dim mvTblName As String
        Dim sSQL As String
        Dim NewItem As ORDERI
        Dim NewOrder As ORDERH
        Dim sOPDate As String = ""
        Dim sAreaNo As String, sTblNo As String
        Dim sNewOrder As Boolean
        Dim vCheckNo As String, sStatus As String
        Dim sOrderPID As String
        Dim sRemark As String
        Dim sPreFix As String
        Dim sServID As String
        Dim sUserID As String, vRno As Integer
        Dim sCalendarDate As String
        Dim sControlItem As String
        Dim vCustCount01 As Object, vCustCount02 As Object, vCustCount03 As Object, vCustCount04 As Object
        Dim vOPDate As Object
        Dim iUBC As Integer
        Dim liSeqCount As Integer
        Dim stmpOrderTime As String
        Dim sTMP2 As String
        Dim sStoreID As String = ""
        Dim sOPD As String
        Dim dAmt As Decimal
        Dim vPOSID As String
        Dim sTMP1 As String = ""
        Dim sTrans As Boolean
        Dim sSoldOutItem As String
        Dim s As String
        Dim sNextNo As String
        Dim sLastFileDate As String
        MsgOrderC1 = ""

        sOPD = ""
        lsCmds = Split(psCmd, ";")
        ' The business date comes from the OPDATE parameter when it holds a valid date and falls
        ' back to the current time otherwise. sOPD uses the gCalendar format for OrderDate, and
        ' sCalendarDate is a plain yyyyMMdd string for MPO_Order.
        If Not bmADODB.GetParamValue("OPDATE", sOPD, Me.mCnt) Then sOPD = ""
        If bmBase.IsDate(sOPD) Then
            vOPDate = CVDate(sOPD)
            sOPD = Format(CVDate(CStr(vOPDate)), gCalendar)
        Else
            vOPDate = Now
            sOPD = Format(CVDate(CStr(vOPDate)), gCalendar)
        End If
        sCalendarDate = Format(vOPDate, "yyyyMMdd")

        ' ControlItem is a "/"-separated list of item names whose quantity is limited by the
        ' customer count in the item loop.
        If Not bmADODB.GetParamValue("ControlItem", sControlItem, Me.mCnt) Then sControlItem = ""

        '取得桌號
        lc = Split(lsCmds(0), vbTab)
        ' The header's upper bound decides which optional fields exist. At exactly 8 fields, field
        ' 7 is the remark; with more, fields 7 to 10 are customer counts and field 11 is the
        ' remark.
        iUBC = UBound(lc)
        mvTblName = lc(2)
        liCustMax = ValFS(lc(3))
        dAmt = ValFS(lc(4))
        ' Only the last 4 characters of the POS field are kept.
        vPOSID = Right(lc(6), 4)
        sUserID = lc(5)
        sRemark = ""
        If iUBC > 10 Then sRemark = lc(11)
        If iUBC = 7 Then sRemark = lc(7)
        sSoldOutItem = ""
        ' When kitchen checking is on, every item name is gathered into a quoted list, and
        ' menuitem rows in that list whose kptype starts with "-" and whose typeno is below 1000
        ' count as paused.
        If msKPCheck = "Y" Then
            '檢查暫停點餐品項
            For K = 1 To UBound(lsCmds)
                lc = Split(lsCmds(K), vbTab)
                If UBound(lc) >= 2 Then
                    mvItem = lc(2)
                    If sSoldOutItem <> "" Then sSoldOutItem &= ","
                    sSoldOutItem &= QuotStr(mvItem, False)
                End If
            Next
            s = "select itemname, kptype from menuitem " _
                & " where itemname in (" & sSoldOutItem & ") " _
                & "  and kptype like '-%'  " _
                & "  and typeno < 1000 "
            WriteLog("KPCheck:" & s, msLogFile)
            rs = Me.mCnt.Execute(s)
            ' sSoldOutItem is reused here to hold the paused names joined by "/". It is left empty
            ' when none are found, and the item loop relies on that to start its duplicate list
            ' empty.
            sSoldOutItem = ""
            Do While Not rs.EOF
                mvItem = (rs.Fields(0).Value & "")
                If sSoldOutItem <> "" Then sSoldOutItem &= "/"
                sSoldOutItem &= mvItem
                rs.MoveNext()
            Loop
            rs.Close()
            If sSoldOutItem <> "" Then
                sTMP = _T("以下品項暫停點餐", "") & ":" & sSoldOutItem
                ' Status 90000000 rejects the whole order and lists the paused items.
                MsgOrderC1 = psAPID & psCmdType & "90000000" & sTMP
                Exit Function
            End If
            WriteLog("KPCheck OK", msLogFile)
        End If
        sTMP = ""

        ' Pre-order tables, named "MPO" or by the translated label, skip all checks below and are
        ' handled entirely by MPO_Order. Its sRetMsg goes into the success reply, and its sTMP1
        ' goes into the failure reply.
        If mvTblName = "MPO" Or mvTblName = _T("預點單", "") Then
            sTMP = _T("MPO點餐", "")
            WriteLog(sTMP)
            If Not MPO_Order(psCmd, sOPD, sCalendarDate, sRetMsg, sTMP1) Then
                MsgOrderC1 = psAPID & psCmdType _
                    & "90000000" & _T("預點作業錯誤", "") & ":" & sTMP1
                Exit Function
            End If
            MsgOrderC1 = (psAPID & psCmdType & "00000000" & sRetMsg)

            Exit Function
        End If
        vCustCount01 = 0
        vCustCount02 = 0
        vCustCount03 = 0
        vCustCount04 = 0
        ' lc is split again from the header because the kitchen check loop overwrote it with item
        ' fields.
        lc = Split(lsCmds(0), vbTab)
        If iUBC > 7 Then vCustCount01 = Val(lc(7))
        If iUBC >= 8 Then vCustCount02 = Val(lc(8))
        If iUBC >= 9 Then vCustCount03 = Val(lc(9))
        If iUBC >= 10 Then vCustCount04 = Val(lc(10))

        ' The duplicate-order check below looks for items of this order stamped between one second
        ' ago and now. For example, at 12:00:05 the window is 12:00:04 to 12:00:05, compared as
        ' fixed-width HH:mm:ss strings.
        stmpOrderTime = Format(Now, "HH:mm:ss")
        ldTMP = DateAdd(DateInterval.Second, -1, Now)
        mvLastOrdTime = Format(ldTMP, "HH:mm:ss")

        NewOrder = New ORDERH
        NewItem = New ORDERI
        sNewOrder = False

        sTMP = "Select Status, AreaNo, TblNo  From tblinfo "
        sTMP = sTMP & " Where  TblName = " & QuotStr(mvTblName, False)
        ' An unknown table name gets 90000000, and a table whose status is "C" gets 9A000000.
        rs = Me.mCnt.Execute(sTMP)
        If rs.EOF Then
            rs.Close()
            MsgOrderC1 = psAPID & psCmdType & "90000000" & _T("本桌號不存在", "")
            Exit Function
        Else
            sStatus = (rs.Fields(0).Value & "")
            sAreaNo = (rs.Fields(1).Value & "")
            sTblNo = (rs.Fields(2).Value & "")
            rs.Close()
            If sStatus = "C" Then
                sTMP = _T("桌號在結帳狀態:", "") & mvTblName
                Call bmADODB.WriteAPLog("LorraTix", "MsgOrderC1", _T("本桌已在結帳狀態,不可點餐", ""), mCnt)
                MsgOrderC1 = psAPID & psCmdType & "9A000000" & sTMP
                Exit Function
            End If

            sTMP = "Select Rno , OrderPID ,TblSeq, CheckNo, FileDate, ServID, UserID  From OrderH "
            sTMP = sTMP & " Where opdate is null " _
                 & "   And BillTime = '' " _
                 & "   And TblName = " & QuotStr(mvTblName, False)
            sTMP = sTMP & " order by tblseq desc "
            ' An open order is one with no opdate and an empty BillTime. Only the row with the
            ' highest tblseq is read.
            rs = Me.mCnt.Execute(sTMP)
            If rs.EOF Then
                rs.Close()
                sTMP = mvTblName & _T("開新番", "")
                WriteLog(sTMP)
                ' With msOpenTableCheck set to "Y", a table without an open order is refused with
                ' 9B000000 rather than starting a new one.
                If msOpenTableCheck = "Y" Then
                    '檢查是否有開桌
                    sTMP = psAPID & psCmdType _
                        & "9B000000" & _T("本桌號尚未開桌", "")
                    MsgOrderC1 = sTMP
                    Exit Function
                End If
                sOPDate = Format(vOPDate, "yyyyMMdd")
                ' The numbering prefix is "OH" in single-sequence mode. Otherwise it is built from
                ' two-digit area and table numbers, such as area 3, table 5 giving "0305". Areas
                ' of 90 and above drop the table, so area 91 gives "9100".
                If msSingleSEQ = "Y" Then
                    sPreFix = "OH"
                Else
                    If ValFS(sAreaNo) >= 90 Then
                        sPreFix = Format(ValFS(sAreaNo), "00") & "00"
                    Else
                        sPreFix = Format(ValFS(sAreaNo), "00") & Format(ValFS(sTblNo), "00")
                    End If
                End If
                ' Sequence numbers are drawn until the resulting OrderPID, such as "A1-12", is not
                ' already used by an open order. A failure to draw a number replies 99000000 with
                ' its message.
                Do
                    '讀取下一筆自動編號
                    If Not bmADODB.GetNextXXNo(sPreFix, sOPDate, liSeqCount, sNextNo, mCnt) Then
                        sTMP = _T("自動編號程序錯誤", "")
                        sTMP1 = sTMP
                        Call bmADODB.WriteAPLog("LorraTix", "MsgOrderC1", sTMP, mCnt)
                        GoTo errHandle
                    End If
                    sOrderPID = mvTblName & "-" & liSeqCount
                    sTMP = "Select OrderPID From OrderH " _
                        & " WHERE OPDate is NULL " _
                        & "   AND OrderPID = " & QuotStr(sOrderPID, False)
                    rs = Me.mCnt.Execute(sTMP)
                    If Not rs.EOF Then
                        rs.Close()
                        sTMP = _T("自動編號重覆", "")
                        WriteLog(sTMP & ":" & sOrderPID, msLogFile)
                    Else
                        rs.Close()
                        Exit Do
                    End If
                Loop

                NewOrder.AreaNo = CInt(sAreaNo)
                NewOrder.BillTime = ""
                NewOrder.CheckNo = ""
                NewOrder.CustTotal = liCustMax
                NewOrder.OrderAmt = dAmt
                NewOrder.OrderDate = sOPD
                NewOrder.OrderPID = sOrderPID
                NewOrder.POSID = vPOSID
                NewOrder.Remark = sRemark
                NewOrder.ServID = sUserID
                NewOrder.StoreID = sStoreID
                NewOrder.TblName = mvTblName
                NewOrder.TblNo = sTblNo
                NewOrder.TblSeq = liSeqCount
                NewOrder.UserID = sUserID
                NewOrder.CustCount01 = vCustCount01
                NewOrder.CustCount02 = vCustCount02
                NewOrder.CustCount03 = vCustCount03
                NewOrder.CustCount04 = vCustCount04
                ' The header is only prepared here. It is inserted later inside the transaction,
                ' after all item checks pass.
                sNewOrder = True
            Else
                vRno = CInt(ValFS(rs.Fields("RNo").Value & ""))
                sOrderPID = rs.Fields("OrderPID").Value & ""
                liSeqCount = CInt(ValFS(rs.Fields("TblSeq").Value & ""))
                vCheckNo = rs.Fields("CheckNo").Value & ""
                sServID = rs.Fields("ServID").Value & ""
                ' A check number longer than 6 characters on the open order blocks further
                ' ordering with 9C000000.
                If vCheckNo <> "" And Len(vCheckNo) > 6 Then
                    rs.Close()
                    sTMP = _T("桌號已出帳單, 無法點餐", "") & vCheckNo
                    WriteLog(sTMP)
                    MsgOrderC1 = psAPID & psCmdType _
                        & "9C000000" & sTMP
                    Exit Function
                End If
                '檢查  最後下單時間
                sTMP = _T("點餐", "") & sOrderPID & CStr(miMaxOrderTime)
                WriteLog(sTMP)
                ' When miMaxOrderTime is positive, it is a limit in minutes from the header's
                ' FileDate. With a limit of 120, an order opened at 10:00 is refused with 91000000
                ' from 12:00 on.
                If miMaxOrderTime > 0 Then
                    sTMP = rs.Fields("FileDate").Value & ""
                    ldTMP = CVDate(sTMP)
                    liCnt = DateDiff("n", ldTMP, Now)
                    If liCnt >= miMaxOrderTime Then
                        rs.Close()
                        sTMP = _T("超過可點單時間", "")
                        WriteLog(sTMP & ":" & liCnt & "/" & miMaxOrderTime & ":" & sOrderPID)
                        MsgOrderC1 = psAPID & psCmdType & "91000000" & sTMP
                        Exit Function
                    End If
                End If
                rs.Close()
                '不允許同一張單,同一秒下兩次
                sTMP = "Select * From OrderI "
                sTMP = sTMP & " Where opdate is null "
                sTMP = sTMP & "   And OrderPID = " & QuotStr(sOrderPID, False)
                sTMP = sTMP & "   And OrderTime >= " & QuotStr(mvLastOrdTime, False)
                sTMP = sTMP & "   And OrderTime <= " & QuotStr(stmpOrderTime, False)
                ' Any item of this order already stamped within the one-second window gets
                ' 9D000000, so a resent command is not stored twice.
                rs = Me.mCnt.Execute(sTMP)
                If Not rs.EOF Then
                    rs.Close()
                    sTMP = _T("不允許1秒內重覆點單", "") & sOrderPID
                    WriteLog(sTMP)
                    MsgOrderC1 = psAPID & psCmdType _
                        & "9D000000" & sTMP
                    Exit Function
                End If
                rs.Close()
                'SQL查上回訂單時間

                sTMP = "Select Max(FileDate) as FileDate From OrderI "
                sTMP = sTMP & " Where opdate is null "
                sTMP = sTMP & "   And OrderPID = " & QuotStr(sOrderPID, False)
                rs = Me.mCnt.Execute(sTMP)
                ' MAX returns one row even when the order has no items. A Null FileDate then only
                ' logs, while a last item less than 5 minutes old gets 92000000.
                If Not rs.EOF Then
                    sLastFileDate = (rs.Fields("FileDate").Value & "")
                    rs.Close()
                    WriteLog("CheckLastOrderTime:" & sLastFileDate)
                    If sLastFileDate <> "" Then
                        liCnt = DateDiff(DateInterval.Minute, CVDate(sLastFileDate), Date.Now)
                        If liCnt < 5 Then
                            sTMP = _T("距上次點餐還沒有超過5分鐘", "")
                            WriteLog(sTMP)
                            MsgOrderC1 = psAPID & psCmdType _
                            & "92000000" & sTMP
                            Exit Function
                        End If
                    Else
                        sTMP = "LastOrderTime NULL"
                        WriteLog(sTMP)
                    End If
                End If


            End If


        End If

        ' Limits depend on the customer count: 0 to 3 allow 10 item lines, 4 to 5 allow 12 and 6
        ' or more allow 16, each with at most 10 per line. A negative count matches no case, which
        ' leaves both limits at 0.
        Select Case liCustMax
            Case 0, 1, 2, 3
                liMaxItems = 10
                liMaxQty = 10
            Case 4, 5
                liMaxItems = 12
                liMaxQty = 10
            Case Is >= 6
                liMaxItems = 16
                liMaxQty = 10
        End Select

        '逐筆處理訂單內容
        For K = 1 To UBound(lsCmds)
            lb = False
            lc = Split(lsCmds(K), vbTab)
            ' Lines with fewer than 6 fields are skipped here and are not counted in J.
            If UBound(lc) < 5 Then Continue For
            J = J + 1
            mvItem = "[" & lc(2) & "]"
            mvQty = ValFS(lc(5))

            ' Names are wrapped in brackets so that duplicates match whole names only. For
            ' example, "[Tea]" is not found inside "[Milk Tea]". A repeat gets 93000000, and a
            ' quantity over the limit gets 94000000.
            If InStr(sSoldOutItem, mvItem, CompareMethod.Text) > 0 Then
                sTMP = _T("本次點餐中有重覆品項", "") & mvItem
                WriteLog(sTMP)
                MsgOrderC1 = psAPID & psCmdType _
                    & "93000000" & sTMP
                Exit Function
            End If
            If mvQty > liMaxQty Then
                sTMP = mvItem & _T(",數量超過:", "") & mvQty & ">" & liMaxQty
                Call WriteLog(sTMP)
                MsgOrderC1 = psAPID & psCmdType _
                            & "94000000" & sTMP
                Exit Function
            End If

            sSoldOutItem &= mvItem

            mvItem = lc(2)  '不加[]
            Select Case mvItem
                Case "本日特點", "AAAAA", "BBBBB"
                    lb = True
                Case Else
                    ' A "/" is appended to both strings so that the last list entry matches too.
                    ' With ControlItem "A/B", "B/" is found in "A/B/".
                    If InStr(sControlItem & "/", mvItem & "/") > 0 Then
                        lb = True
                    End If
            End Select
            ' For a controlled item, the quantity already on the order plus this line must not
            ' exceed the customer count. With 4 customers and 3 already ordered, ordering 2 gives
            ' 5 and is refused with 95000000.
            If lb Then
                sTMP = "Select sum(Qty) as SumQty From OrderI"
                sTMP = sTMP & " Where opdate is null "
                sTMP = sTMP & "   And OrderPID = " & QuotStr(sOrderPID, False)
                sTMP = sTMP & "   And ItemName = " & QuotStr(mvItem, False)
                rs = Me.mCnt.Execute(sTMP)
                If Not rs.EOF Then
                    liSQty = ValFS((rs.Fields(0).Value & ""))
                End If
                rs.Close()
                '依客數檢查可點數量 (含目前要點數量)
                If mvQty + liSQty > liCustMax Then
                    '數量不能超過客數
                    sTMP = mvItem & _T(",數量不能超過客數:", "") & mvQty & _T("(已點:", "") & liSQty
                    WriteLog(sTMP)
                    MsgOrderC1 = psAPID & psCmdType _
                        & "95000000" & sTMP
                    Exit Function
                End If
            End If
        Next
        ' The line limit counts item lines, not quantities, and is checked only after every line
        ' passes. An excess gets 96000000.
        If J > liMaxItems Then
            sTMP = _T("客數:", "") & liCustMax _
                & ", 點餐項數不能超過" & liMaxItems
            WriteLog(sTMP)
            MsgOrderC1 = psAPID & psCmdType _
                           & "96000000" & sTMP
            Exit Function
        End If

        ' The header insert, the table sequence update and all item inserts share this
        ' transaction. sTrans tells errHandle whether a rollback is needed.
        mCnt.BeginTrans()
        sTrans = True

        If sNewOrder Then
            If Not NewOrder.AddNew(mCnt) Then
                s = "MsgOrderC1_Add_OrderH fail:" & sOrderPID
                sTMP1 = s
                Call WriteLog(s, msLogFile)
                GoTo errHandle
            End If
            '更新桌次輪序
            sSQL = "UPDATE TBLINFO SET SeqCount =  1  WHERE TblName = " & QuotStr(mvTblName, False) _
                & "  and seqcount <= 0 "
            mCnt.Execute(sSQL, vRecAffected)
            ' SeqCount becomes 1 only when it was 0 or below. Otherwise no row changes, so a log
            ' entry is written and the counter is incremented instead.
            If vRecAffected <> 1 Then
                s = _T("更新桌次輪序失敗", "") & ": " & sOrderPID
                Call bmADODB.WriteAPLog("LorraTix", "MsgOrderC1", s, mCnt)
                sSQL = "UPDATE TBLINFO SET SeqCount =  SeqCount + 1  WHERE TblName = " & QuotStr(mvTblName, False)
                mCnt.Execute(sSQL, vRecAffected)
            End If
        Else
            '更新OrderH的OrderAmt
            sSQL = "Update OrderH set  OrderAmt = orderamt + " & dAmt
            ' For an existing order, the header amount is increased by this order's amount, and
            ' the remark is replaced only when a new one was sent.
            If sRemark <> "" Then
                sSQL = sSQL & " , remark = " & QuotStr(sRemark, False)
            End If
            sSQL = sSQL & " Where rno = " & vRno
            mCnt.Execute(sSQL)
        End If
        lb = False
        ' This loop indexes fields up to 14, so a non-blank line with fewer fields raises an error
        ' that ends in ErrOne and a rollback. NewItem is reused, and ListNo is the segment index.
        For K = 1 To UBound(lsCmds)
            If Trim(lsCmds(K)) = "" Then Continue For
            lc = Split(lsCmds(K), vbTab)
            NewItem.Amt = Val(lc(6))
            NewItem.DelMark = lc(11)
            NewItem.ItemCode = lc(13)
            NewItem.ItemName = lc(2)
            NewItem.ItemType = lc(3)
            NewItem.RefKPType = lc(14)
            ' The leading "-" that marks a paused kitchen type is removed before the printer port
            ' is built. Type "K" gives "PK", or with per-area ports and area 3 gives "P3K".
            If Left(NewItem.RefKPType, 1) = "-" Then NewItem.RefKPType = Mid(NewItem.RefKPType, 2)
            If mvKPbyArea = "Y" Then
                NewItem.KPort = "P" & sAreaNo & NewItem.RefKPType
            Else
                NewItem.KPort = "P" & NewItem.RefKPType
            End If
            NewItem.ListNo = K
            NewItem.TypeNo = Val(lc(1))
            NewItem.OrderDate = sOPD
            NewItem.OrderPID = sOrderPID
            NewItem.OrderTime = stmpOrderTime
            NewItem.OrderUserID = sUserID
            NewItem.Price = Val(lc(4))
            NewItem.PriceCap = lc(8)
            NewItem.PriceType = lc(7)
            If Trim(NewItem.PriceType) = "" Then NewItem.PriceType = "1"
            NewItem.Qty = Val(lc(5))
            NewItem.RefCheckNo = ""
            NewItem.Remark = lc(12)
            NewItem.TblName = mvTblName
            NewItem.TblSeq = liSeqCount
            ' A line without a delete mark that has a zero amount but a positive price is marked
            ' "f" as an add-on.
            If NewItem.DelMark = "" Then
                If NewItem.Amt = 0 And NewItem.Price > 0 Then
                    NewItem.DelMark = "f"   '加價品項
                End If
            End If
            ' Items are tagged as non-service by a name ending in "*NS". Negative-price lines are
            ' also tagged by kitchen type "NS". Set types S2, S3 and SX become SX, and all others
            ' become NS.
            If NewItem.Price < 0 Then
                If Right(NewItem.ItemName, 3) = "*NS" Or NewItem.RefKPType = "NS" Then
                    Select Case NewItem.ItemType
                        Case "S2", "S3", "SX"
                            NewItem.ItemType = "SX"
                        Case Else
                            NewItem.ItemType = "NS"
                    End Select
                End If
            Else
                If Right(NewItem.ItemName, 3) = "*NS" Then
                    Select Case NewItem.ItemType
                        Case "S2", "S3", "SX"
                            NewItem.ItemType = "SX"
                        Case Else
                            NewItem.ItemType = "NS"
                    End Select

                End If
            End If
            NewItem.ServType = ""
            ' The take-out service type comes from the remark wording, from an area of 90 or
            ' above, or from the first two characters of the table name.
            If InStr(1, NewItem.Remark, _T("外帶", ""), CompareMethod.Text) >= 1 Then
                NewItem.ServType = _T("外帶", "")
            ElseIf InStr(1, NewItem.Remark, _T("外賣", ""), CompareMethod.Text) >= 1 Then
                NewItem.ServType = _T("外帶", "")
            ElseIf Val(sAreaNo) >= 90 Then
                NewItem.ServType = _T("外帶", "")

            Else
                Select Case bmBase.LeftFS(mvTblName, 2)
                    Case _T("外帶", ""), _T("外送", "")
                        NewItem.ServType = "外帶"
                End Select

            End If
            NewItem.POSID = vPOSID

            ' The optional field 15 gives the store ID, cut to 24 characters.
            If UBound(lc) > 14 Then
                NewItem.StoreID = Mid(lc(15), 1, 24)
            Else
                NewItem.StoreID = ""
            End If

            NewItem.UpdDate = ""

            ' A single failed item insert sends the whole order to errHandle, which rolls back the
            ' header and any items already inserted.
            If NewItem.AddNew(mCnt) Then
            Else
                s = "MsgOrderC1_Add_OrderI fail:" & NewOrder.OrderPID _
                                       & "-" & NewItem.ItemName
                sTMP1 = s
                Call WriteLog(s, msLogFile)
                GoTo errHandle
            End If


        Next
        mCnt.CommitTrans()
        sTrans = False

        sTMP = _T("MsgOrderC1寫入完成", "") & sOrderPID
        WriteLog(sTMP, msLogFile)
        ' The notice uses the order ID and time left on NewItem by the last processed line.
        If NewItem.OrderTime = "" Then
            sTMP = _T("點單時間有問題", "") & NewItem.OrderPID
            WriteLog(sTMP, msLogFile)
            RaiseEvent NotifyEvent(sTMP)
        Else
            sTMP2 = "ORDER:" & NewItem.OrderPID & "," & NewItem.OrderTime
            RaiseEvent NotifyEvent(sTMP2)
        End If
        MsgOrderC1 = psAPID & psCmdType & "00000000"
        Exit Function
' Cleanup runs with errors ignored, so closing a recordset that is already closed or was never
' opened cannot loop back. The reply carries 99000000 and the text in sTMP1.
errHandle:
        On Error Resume Next
        If sTrans Then mCnt.RollbackTrans()
        rs.Close()
        WriteLog("MsgOrderC1 Error!!", msLogFile)
        MsgOrderC1 = psAPID & psCmdType _
            & "99000000" & sTMP1
        Exit Function

ErrOne:
        ' ErrorSave records the runtime error, and the raw command is logged before the shared
        ' failure reply is built.
        ErrorSave("MsgOrderC1", "")
        WriteLog(psCmd, msLogFile)
        GoTo errHandle
        Resume Next
    End Function
End Class
