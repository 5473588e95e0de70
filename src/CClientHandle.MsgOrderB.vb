Option Compare Text
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Net.Sockets
Imports ADODB
Partial Public Class CClientHandle
    Implements IDisposable

    ''' <summary>
    ''' Any runtime error jumps to Error_Handler, which logs the raw command and continues into
    ''' Error_Release. That path rolls back only if a transaction was begun, so the header update
    ''' and all item inserts succeed or fail together.
    ''' </summary>
    Private Function MsgOrderB(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String, ByRef pSock As System.Net.Sockets.NetworkStream) As String
        '點餐要求-不含價份餐
        '加點只傳入菜色
        On Error GoTo Error_Handler
        Dim strItem() As String
        Dim strItem2() As String
        Dim strItem3() As String
        Dim AutoTrans As Boolean
        Dim H_PRINT As Boolean
        Dim dStartDate As DateTime
        Dim mvRow As Integer
        Dim rsTemp As ADODB.Recordset
        Dim sArea As String
        Dim NSTmp As String = ""
        Dim StrSql, mvTaiwanOrderDate As String
        Dim rStr As String = ""
        Dim mvTblSeq As String
        Dim mvSheetNo As Integer
        Dim sTblNo, sStatus As String
        Dim oh As ORDERH
        Dim oi As ORDERI
        Dim mvOrderPID As String
        Dim mvRno As Integer
        Dim T61, mvRemark As Object
        Dim mvOrderTime As String
        Dim mvNowTime As String
        Dim mCustCount01, mCustCount02, mCustCount03, mCustCount04 As Object
        Dim mvCustTotal As Integer
        Dim mvServID, mvStoreID As String
        Dim mStoreID As String = ""
        Dim AutoAddNo As Boolean

        Dim mvOrderAmt As Decimal
        Dim tmpStr As String = ""
        Dim mTmp, mTmp2 As String
        Dim mHr As Integer
        Dim mPOSID As String
        Dim strCmd As String
        Dim mOPDate As String
        Dim mItemName As String
        Dim mSqlIn As String
        Dim mi As Integer
        Dim mLastOrderTime As String
        Dim miMinOrder As Integer
        Dim nn As Integer
        Dim mNowHr As Integer
        Dim mvDesc As String
        Dim mvPassCode As String
        Dim mhOrderDate As String
        Dim mhTaiwanDate As Object
        Dim mvWeekDayNS As String
        Dim mvColCnt As Object
        Dim mother As String
        Dim mdOrderAmt As Decimal
        Dim mdTmp As Date

        mvTaiwanOrderDate = ""
        ' strItem(0) is the header line; strItem(1) through UBound are item lines. The item loops
        ' below start at 1 for that reason.
        strItem = Split(psCmd, ";")

        ' The business date comes from the OPDATE parameter and falls back to the current clock
        ' when the parameter is missing or not a date. mvTaiwanOrderDate ends in yyyy/MM/dd form
        ' for the records, and mhOrderDate ends in yyyyMMdd form.
        If bmADODB.GetParamValue("OPDATE", mvTaiwanOrderDate, mCnt) = False Then
            mvTaiwanOrderDate = ""
        End If

        If bmBase.IsDate(mvTaiwanOrderDate) Then
            mhTaiwanDate = bmBase.CVDate(mvTaiwanOrderDate)
            mvTaiwanOrderDate = VB.Format(bmBase.CVDate(mhTaiwanDate), "yyyy/MM/dd")

        Else
            mhTaiwanDate = VB.DateAndTime.Now
            mvTaiwanOrderDate = VB.Format(bmBase.CVDate(mhTaiwanDate), "yyyy/MM/dd")
        End If
        mhOrderDate = VB.Format(mhTaiwanDate, "yyyyMMdd")
        mvNowTime = ""
        mvWeekDayNS = ""

        '檢查是否平日上班時間內點餐
        mvWeekDayNS = "N"
        ' mvNowTime is borrowed here to hold the CalcWeekDayNS switch. It is overwritten with the
        ' clock time before any order time is computed.
        If bmADODB.GetParamValue("CalcWeekDayNS", mvNowTime, mCnt) = False Then
            mvNowTime = "N"
        Else
            mvNowTime = UCase(mvNowTime)
        End If
        mTmp = ""
        mHr = 0
        mNowHr = 0
        If mvNowTime = "Y" Then 'For WeekDay

            ' The end hour defaults to 18 when it is missing or outside 0..24. Val of a
            ' non-numeric text gives 0, which passes the range test and makes the window empty,
            ' because no hour is both >= 7 and < 0.
            If bmADODB.GetParamValue("CalcWeekDayNS_HourE", mTmp, mCnt) = False Then
                mHr = 18
            Else
                mHr = VB.Val(mTmp)
                If mHr < 0 Or mHr > 24 Then
                    mHr = 18
                End If
            End If


            If mvNowTime = "Y" Then

                ' With vbMonday, Monday through Friday give 1..5. For example, a Tuesday at 17:30
                ' with the default end hour gives hour 17 in [7,18), so mvWeekDayNS becomes "Y"
                ' and the item types are remapped in the line loop. At 18:00 the window is already
                ' closed.
                If Weekday(VB.DateAndTime.Now, vbMonday) <= 5 Then '1~5為一~五
                    mNowHr = Hour(VB.DateAndTime.Now)
                    If mNowHr >= 7 And mNowHr < mHr Then

                        mvWeekDayNS = "Y"
                    End If
                End If
            End If
        End If


        ' Header fields by index: 2 is the table name, 3 the customer total, 4 the order amount, 5
        ' the user code, and 6 the POS ID, of which only the last four characters are kept.
        ' mvColCnt is the highest index, not the field count.
        strItem2 = Split(strItem(0), Chr(9))
        mvColCnt = UBound(strItem2)
        Dim mvTblNo As String = strItem2(2)
        mvCustTotal = bmBase.ValFS(strItem2(3))
        mvOrderAmt = bmBase.ValFS(strItem2(4))
        mPOSID = VB.Right(strItem2(6), 4)
        Dim mvUserCode As String = strItem2(5)
        mvRemark = ""
        ' The header remark sits at index 11 when there are more than eleven fields. It sits at
        ' index 7 when there are exactly eight fields (UBound 7).
        If mvColCnt > 10 Then
            mvRemark = strItem2(11)
        End If
        If mvColCnt = 7 Then
            mvRemark = strItem2(7)
        End If

        bmBase.WriteLog("TblName:" & mvTblNo, msLogFile)
        '2.4.6.2 ADD 檢查KPtype停售 *Start
        If msKPCheck = "Y" Then
            mSqlIn = ""
            For mvRow = 1 To UBound(strItem)
                strItem3 = Split(strItem(mvRow), Chr(9))

                If UBound(strItem3) >= 2 Then
                    mItemName = strItem3(2)
                    If mSqlIn <> "" Then
                        mSqlIn = mSqlIn & ","
                    End If
                    mSqlIn = mSqlIn & bmBase.QuotStr(mItemName, False)
                End If
            Next
            strCmd = "select itemname, kptype from menuitem " & _
                " where itemname in (" & mSqlIn & ")  " & _
                " and kptype like '-%' " & _
                "   and typeno < 1000 "
            bmBase.WriteLog("KPCheck:" & strCmd, msLogFile)
            rsTemp = mCnt.Execute(strCmd)
            mSqlIn = ""
            Do Until rsTemp.EOF
                mItemName = rsTemp.Fields(0).Value & ""
                If mSqlIn <> "" Then
                    mSqlIn = mSqlIn & "/"
                End If
                mSqlIn = mSqlIn & mItemName
                rsTemp.MoveNext()
            Loop
            ' Any match rejects the whole request with status 90000000 and the matched names
            ' joined by "/". Nothing has been written at this point.
            If mSqlIn <> "" Then
                rStr = bmBase._T("以下品項暫停點餐", "") & ":" & mSqlIn
                NSTmp = psAPID & psCmdType & "90000000" & rStr
                MsgOrderB = NSTmp
                Exit Function
            Else
                bmBase.WriteLog("KPCheck OK", msLogFile)
            End If
        End If
        '2.4.6.2 ADD *End
        mvDesc = ""
        ' For BSMLG, only item lines with at least six fields are counted. A repeated item name
        ' rejects the request with 94000000, and so does a count above eight.
        If msCustAPP = "BSMLG" Then
            mother = ""
            mi = 0
            For mvRow = 1 To UBound(strItem)
                strItem3 = Split(strItem(mvRow), Chr(9))
                If UBound(strItem3) >= 5 Then
                    mTmp2 = "[" & strItem3(2) & "]"
                    mdOrderAmt = bmBase.ValFS(strItem3(5))
                    ' Each name is wrapped in brackets before searching the accumulated list. This
                    ' way "[Tea]" does not match inside "[Milk Tea]", and only exact repeats are
                    ' caught.
                    If InStr(mother, mTmp2) > 0 Then
                        mvDesc = bmBase._T("本次點餐中有重覆品項", "") & mTmp2
                        bmBase.WriteLog(mvDesc)
                        NSTmp = psAPID & psCmdType & "94000000" & mvDesc
                        MsgOrderB = NSTmp
                        Exit Function
                    End If
                    mother = mother & mTmp2
                    mi = mi + 1
                End If
            Next
            If mi > 8 Then '超過8個品項
                mvDesc = bmBase._T("本次點餐超過8個品項=>", "") & mi
                bmBase.WriteLog(mvDesc)
                NSTmp = psAPID & psCmdType & "94000000" & mvDesc
                MsgOrderB = NSTmp
                Exit Function
            End If
        End If
        '2.3.75 ADD for MPO *Start
        If mvTblNo = "MPO" Or mvTblNo = bmBase._T("預點單", "") Then
            mvDesc = bmBase._T("MPO點餐", "")
            bmBase.WriteLog(mvDesc)

            If MPO_Order(psCmd, mvTaiwanOrderDate, mhOrderDate, mOPDate, rStr) = False Then
                NSTmp = psAPID & psCmdType & "90000000" & bmBase._T("預點作業錯誤", "") & ":" & rStr
                MsgOrderB = NSTmp
                Exit Function
            End If
            NSTmp = psAPID & psCmdType & "" & "00000000" & mOPDate
            MsgOrderB = NSTmp
            Exit Function
        ElseIf msPOrder = "Y" Then
            mvDesc = bmBase._T("MPO預點餐", "")
            bmBase.WriteLog(mvDesc, msLogFile)
            If MPO_Order(psCmd, mvTaiwanOrderDate, mhOrderDate, mOPDate, rStr) = False Then
                mvDesc = bmBase._T("預點作業錯誤", "") & ":" & rStr
                bmBase.WriteLog(mvDesc, msLogFile)
                NSTmp = psAPID & psCmdType & "" & "90000000" & bmBase._T("預點作業錯誤", "") & ":" & rStr
                MsgOrderB = NSTmp
                Exit Function
            Else
                mvDesc = bmBase._T("預點作業OK", "") & ":" & mOPDate
                bmBase.WriteLog(mvDesc, msLogFile)
            End If

            NSTmp = psAPID & psCmdType & "" & "00000000" & mOPDate
            MsgOrderB = NSTmp
            Exit Function
        End If
        '2.3.75 ADD  *End

        mCustCount01 = 0
        mCustCount02 = 0
        mCustCount03 = 0
        mCustCount04 = 0
        ' Optional customer counts come from header fields 7 to 10. For example, with UBound 8,
        ' CustCount01 is read from field 7 and CustCount02 from field 8, while 03 and 04 stay 0.
        If mvColCnt > 7 Then
            mCustCount01 = VB.Val(strItem2(7))
        End If
        If mvColCnt >= 8 Then
            mCustCount02 = VB.Val(strItem2(8))
        End If
        If mvColCnt >= 9 Then
            mCustCount03 = VB.Val(strItem2(9))
        End If
        If mvColCnt >= 10 Then mCustCount04 = VB.Val(strItem2(10))
        '明列2.3.70
        If msCustCode = "SY" Then
            mCustCount04 = 1 'VALUE START
        End If
        '明列2.3.70


        mvNowTime = VB.Format(VB.DateAndTime.Now, "HH:mm:ss")
        ' mvOrderTime is one second before mvNowTime. The duplicate-order query for an open order
        ' uses this two-time window, and mvNowTime is stamped on every line written.
        dStartDate = VB.DateAndTime.DateAdd(Microsoft.VisualBasic.DateInterval.Second, -1, VB.DateAndTime.Now)
        mvOrderTime = VB.Format(dStartDate, "HH:mm:ss")

        oh = New ORDERH
        oi = New ORDERI
        AutoAddNo = False
        ' The table name must exist in tblinfo, otherwise the reply is 91000000. The table's
        ' status, area and number are kept for numbering, the header and the kitchen ports.
        StrSql = "Select Status, AreaNo, TblNo " & _
                " From tblinfo "
        StrSql = StrSql & " Where  TblName = " & bmBase.QuotStr(mvTblNo, False)
        rsTemp = mCnt.Execute(StrSql)
        If rsTemp.EOF Then
            NSTmp = psAPID & psCmdType & "91000000" & bmBase._T("本桌號不存在", "")
            MsgOrderB = NSTmp
            Exit Function
        End If
        sStatus = rsTemp.Fields(0).Value & ""
        sArea = rsTemp.Fields(1).Value & ""
        sTblNo = rsTemp.Fields(2).Value & ""
        ' A table in status "C" is only logged; the order still proceeds.
        If sStatus = "C" Then
            mvDesc = bmBase._T("桌號在結帳狀態:", "") & mvTblNo
            bmBase.WriteLog(mvDesc, msLogFile)

        End If

        ' Finds the table's open order: no opdate and an empty BillTime. tblseq desc makes the
        ' first row the newest sequence when several are open.
        StrSql = "Select Rno " & _
                 ", OrderPID ,TblSeq, CheckNo, FileDate, ServID, UserID, StoreID " & _
                 " From OrderH "
        StrSql = StrSql & " Where opdate is null "
        StrSql = StrSql & "   And BillTime = '' "
        StrSql = StrSql & "   And TblName = " & bmBase.QuotStr(mvTblNo, False)
        StrSql = StrSql & " order by tblseq desc "
        rsTemp = mCnt.Execute(StrSql)
        If rsTemp.EOF Then 'oh Add New
            '自動編單號
            mvDesc = mvTblNo & bmBase._T("開新番", "")
            bmBase.WriteLog(mvDesc)

            ' With msOpenTableCheck "Y", an order cannot open a table by itself; the reply is
            ' 93000000.
            If msOpenTableCheck = "Y" Then
                NSTmp = psAPID & psCmdType & "93000000" & bmBase._T("本桌號尚未開桌", "")
                MsgOrderB = NSTmp
                Exit Function
            End If
            tmpStr = VB.Format(mhTaiwanDate, "yyyyMMdd")
            ' Picks the numbering series. msSingleSEQ "Y" uses the single series "OH". Otherwise
            ' the series is the two-digit area followed by the two-digit table number, so area 3,
            ' table 12 gives "0312". Areas 90 and up share one series per area, so area 95 gives
            ' "9500".
            If msSingleSEQ = "Y" Then
                mvTblSeq = "OH"
            Else

                If bmBase.ValFS(sArea) >= 90 Then
                    mvTblSeq = VB.Format(bmBase.ValFS(sArea), "00") & "00"
                Else
                    mvTblSeq = VB.Format(bmBase.ValFS(sArea), "00") & VB.Format(bmBase.ValFS(sTblNo), "00")

                End If
            End If
' GetNextXXNo fills mvSheetNo and mOPDate for the series and date. A failure leaves with rStr set,
' before any transaction has begun.
Again:
            If bmADODB.GetNextXXNo(mvTblSeq, tmpStr, mvSheetNo, mOPDate, mCnt) = False Then
                mvDesc = bmBase._T("自動編號程序錯誤", "") & mvTblNo
                rStr = mvDesc
                bmBase.WriteLog(mvDesc, msLogFile)
                GoTo Error_Release
            End If
            ' The order ID is the table name, a dash and the sheet number, e.g. table "A5" and
            ' sheet 12 give "A5-12". If an open order already uses that ID, the label jumps back
            ' and draws the next number.
            mvOrderPID = mvTblNo & "-" & mvSheetNo
            StrSql = "Select OrderPID From OrderH " & _
                     " WHERE OPDate is NULL " & _
                         "   AND OrderPID = " & bmBase.QuotStr(mvOrderPID, False)
            rsTemp = mCnt.Execute(StrSql)
            If Not rsTemp.EOF Then
                mvDesc = bmBase._T("自動編號重覆", "")
                bmBase.WriteLog(mvDesc & ":" & mvOrderPID, msLogFile)
                GoTo Again
            End If
            '自動編單號 END
            oh.AreaNo = sArea
            oh.BillTime = ""
            oh.CheckNo = ""
            oh.CustTotal = mvCustTotal
            oh.OrderAmt = mvOrderAmt
            oh.OrderDate = mvTaiwanOrderDate
            oh.OrderPID = mvOrderPID
            oh.POSID = mPOSID
            oh.Remark = mvRemark
            oh.ServID = mvUserCode
            oh.StoreID = mStoreID
            oh.TblName = mvTblNo
            oh.TblNo = sTblNo
            oh.TblSeq = mvSheetNo
            oh.UserID = mvUserCode
            oh.CustCount01 = mCustCount01
            oh.CustCount02 = mCustCount02
            oh.CustCount03 = mCustCount03
            oh.CustCount04 = mCustCount04
            AutoAddNo = True
            ' SeqCount is set to 1 only when it was zero or below. If that did not affect exactly
            ' one row, the failure is written to the application log and SeqCount is incremented
            ' instead.
            StrSql = "UPDATE TBLINFO SET " & _
                    "SeqCount =  1 " & _
                    " WHERE TblName = " & bmBase.QuotStr(mvTblNo, False) & _
                    "  and seqcount <= 0 "

            mCnt.Execute(StrSql, bmADODB.vRecAffected)
            If bmADODB.vRecAffected <> 1 Then
                mvDesc = bmBase._T("更新桌次輪序失敗", "") & ": " & mvOrderPID
                Call bmADODB.WriteAPLog("LorraTix", "MsgOrderB", mvDesc, mCnt)
                StrSql = "UPDATE TBLINFO SET " & _
                   "SeqCount =  SeqCount + 1 " & _
                   " WHERE TblName = " & bmBase.QuotStr(mvTblNo, False)
                mCnt.Execute(StrSql, bmADODB.vRecAffected)
            End If

        Else 'oh Edit
            ' Adding to an existing order: the row number, order ID, sequence, check number,
            ' server and store are read from the newest open header. They are used in the checks
            ' below and in the WHERE clause of the header update.
            mvRno = bmBase.ValFS(rsTemp.Fields("RNo").Value & "")
            mvOrderPID = rsTemp.Fields("OrderPID").Value & ""
            mvSheetNo = bmBase.ValFS(rsTemp.Fields("TblSeq").Value & "")
            T61 = rsTemp.Fields("CheckNo").Value & ""
            mvServID = rsTemp.Fields("ServID").Value & ""
            mvStoreID = rsTemp.Fields("StoreID").Value & ""
            ' For TTL, a CheckNo longer than six characters means a bill was already issued for
            ' the order. The reply is then 92000000 with that number.
            If msCustAPP = "TTL" Then
                If T61 <> "" And Len(T61) > 6 Then

                    mvDesc = bmBase._T("桌號已出帳單, 無法點餐", "") & T61
                    bmBase.WriteLog(mvDesc)
                    NSTmp = psAPID & psCmdType & "92000000" & mvDesc
                    MsgOrderB = NSTmp
                    Exit Function
                End If
            End If
            mvDesc = bmBase._T("點餐", "") & mvOrderPID
            bmBase.WriteLog(mvDesc)
            ' When miMaxOrderTime is set, the header's FileDate limits how long items can be
            ' added. For example, a FileDate 40 minutes old with a limit of 30 gives 40 >= 30, and
            ' the reply is 99000000.
            If miMaxOrderTime > 0 Then
                mLastOrderTime = rsTemp.Fields("FileDate").Value & ""
                mdTmp = bmBase.CVDate(mLastOrderTime)
                miMinOrder = DateDiff("n", mdTmp, VB.DateAndTime.Now)
                If miMinOrder >= miMaxOrderTime Then
                    mvDesc = bmBase._T("超過可點單時間", "")
                    bmBase.WriteLog(mvDesc & ":" & CStr(miMinOrder) & "/" & miMaxOrderTime & ":" & mvOrderPID)
                    NSTmp = psAPID & psCmdType & "99000000" & mvDesc
                    MsgOrderB = NSTmp
                    Exit Function
                End If
            End If
            ' The requesting user code must match the order's ServID, or its StoreID for msCustAPP
            ' "SY". User "9999" and POS IDs starting with "P" make the pass code equal to the user
            ' code, so they always pass.
            If msPassCodeCheck = "Y" Then

                mvPassCode = mvServID
                If msCustAPP = "SY" Then
                    mvPassCode = mvStoreID
                End If
                If mvUserCode = "9999" Then
                    mvPassCode = mvUserCode
                End If
                If Mid(mPOSID, 1, 1) = "P" Then
                    mvPassCode = mvUserCode
                End If
                If mvUserCode <> mvPassCode Then
                    mvDesc = bmBase._T("點餐認證碼錯誤", "")
                    bmBase.WriteLog(mvDesc & ":" & mvServID & "<>" & mvPassCode & ":" & mvOrderPID)
                    NSTmp = psAPID & psCmdType & "99000000" & mvDesc
                    MsgOrderB = NSTmp
                    Exit Function
                End If
            End If
            ' Any line of this order stamped within the last second means the same request arrived
            ' twice. The reply is 96000000.
            StrSql = "Select * From OrderI "
            StrSql = StrSql & " Where opdate is null "
            StrSql = StrSql & "   And OrderPID = " & bmBase.QuotStr(mvOrderPID, False)
            StrSql = StrSql & "   And OrderTime >= " & bmBase.QuotStr(mvOrderTime, False)
            StrSql = StrSql & "   And OrderTime <= " & bmBase.QuotStr(mvNowTime, False)
            rsTemp = mCnt.Execute(StrSql)
            If Not rsTemp.EOF Then
                mvDesc = bmBase._T("不允許1秒內重覆點單", "") & mvOrderPID
                bmBase.WriteLog(mvDesc)
                NSTmp = psAPID & psCmdType & "96000000" & mvDesc
                MsgOrderB = NSTmp
                Exit Function
            End If
            rsTemp.Close()
            ' For BSMLG, a new request is refused with 95000000 if the latest MPO line of this
            ' order is under 5 minutes old. A null latest time is only logged.
            If msCustAPP = "BSMLG" Then
                StrSql = "Select Max(FileDate) as FileDate From OrderI "
                StrSql = StrSql & " Where opdate is null "
                StrSql = StrSql & "   And OrderPID = " & bmBase.QuotStr(mvOrderPID, False)
                StrSql = StrSql & "   And POSID = 'MPO' "
                rsTemp = mCnt.Execute(StrSql)
                If Not rsTemp.EOF Then
                    mLastOrderTime = rsTemp.Fields("FileDate").Value & ""
                    bmBase.WriteLog("CheckLastOrderTime:" & mLastOrderTime)
                    If mLastOrderTime <> "" Then
                        nn = DateDiff(DateInterval.Minute, bmBase.CVDate(mLastOrderTime), Date.Now)
                        If nn < 5 Then
                            mvDesc = bmBase._T("距上次點餐還沒有超過5分鐘", "")
                            bmBase.WriteLog(mvDesc)
                            NSTmp = psAPID & psCmdType & "95000000" & mvDesc
                            MsgOrderB = NSTmp
                            Exit Function
                        End If
                    Else
                        mvDesc = "LastOrderTime NULL"
                        bmBase.WriteLog(mvDesc)
                    End If
                End If

            End If

            '--------------- UPD Time *Start


            StrSql = "Update OrderH set " & _
                " OrderAmt = orderamt + " & mvOrderAmt
            ' The header update adds this request's amount to the stored OrderAmt. The remark, the
            ' customer total and the customer counts are overwritten only when the request carries
            ' them.
            If mvRemark <> "" Then
                StrSql = StrSql & " , remark = " & bmBase.QuotStr(mvRemark, False)
            End If

            ' With msNoUpdCust "Y", the customer figures on an existing order are left unchanged.
            If msNoUpdCust = "Y" Then
                '如果不UPD客數
            Else
                If mvCustTotal <> 0 Then
                    StrSql = StrSql & " , CustTotal = " & mvCustTotal
                End If
                If mvColCnt > 7 Then StrSql &= " , CustCount01 = " & mCustCount01
                If mvColCnt > 8 Then StrSql &= " , CustCount02 = " & mCustCount02
                If mvColCnt > 9 Then StrSql &= " , CustCount03 = " & mCustCount03
                If mvColCnt >= 10 Then StrSql &= " , CustCount04 = " & mCustCount04
            End If
            ' The statement is only built here. It runs after BeginTrans, so a failed line insert
            ' also undoes the amount added to the header.
            StrSql = StrSql & " Where rno = " & mvRno

        End If
        '--------------- UPD Time *END
        mCnt.BeginTrans()
        ' AutoTrans tells Error_Release whether a rollback is needed. Failures before this point
        ' leave it False.
        AutoTrans = True
        If Not AutoAddNo Then mCnt.Execute(StrSql)   ' the header's amount rolls back with the lines
        ' A new order's header is inserted first, inside the transaction. If AddNew returns False,
        ' the whole request is rolled back with that message in rStr.
        If AutoAddNo Then
            If oh.AddNew(mCnt) = False Then
                mvDesc = "MsgOrderB_Add_OrderH fail:" & mvOrderPID
                rStr = mvDesc
                bmBase.WriteLog(mvDesc, msLogFile)
                GoTo Error_Release
            End If
        End If

        H_PRINT = False
        ' Item line fields: 1 TypeNo, 2 name, 3 type, 4 price, 5 qty, 6 amount, 7 price type, 8
        ' price cap, 11 delete mark, 12 remark, 13 code, 14 kitchen type and optional 15 store ID.
        ' Blank lines are skipped, but ListNo still uses the raw row index, so numbering can have
        ' gaps.
        For mvRow = 1 To UBound(strItem)
            If Trim(strItem(mvRow)) = "" Then Continue For
            strItem3 = Split(strItem(mvRow), Chr(9))
            oi.Amt = VB.Val(strItem3(6))
            oi.DelMark = strItem3(11)
            oi.ItemCode = strItem3(13)
            oi.ItemName = strItem3(2)
            oi.ItemType = strItem3(3)
            ' Inside the weekday window, item types are folded as S1/SN→SN, S2/S3/SX→SX, A1→AN and
            ' T1→TN. IA stays IA, and every other type becomes NS.
            If mvWeekDayNS = "Y" Then
                Select Case oi.ItemType
                    Case "S1", "SN"
                        oi.ItemType = "SN"
                    Case "S2", "S3", "SX"
                        oi.ItemType = "SX"
                    Case "A1"
                        oi.ItemType = "AN"
                    Case "T1"
                        oi.ItemType = "TN"
                    Case "IA"
                        oi.ItemType = "IA"
                    Case Else
                        oi.ItemType = "NS"
                End Select
            End If
            oi.RefKPType = strItem3(14)
            ' A leading "-" marks the suspended-item check above and is dropped here. A "/" splits
            ' a dual kitchen type. For example, "-K1/RK" becomes "K1/RK", "/" is at position 3,
            ' NSTmp becomes "K" & "RK" = "KRK", and RefKPType becomes "K1". mNowHr is reused to
            ' hold that position.
            If Left(oi.RefKPType, 1) = "-" Then
                oi.RefKPType = Mid(oi.RefKPType, 2)
            End If
            mNowHr = InStr(1, oi.RefKPType, "/") '可能是雙KPTYPE "口味/RK"
            NSTmp = ""
            If mNowHr > 0 Then
                NSTmp = Mid(oi.RefKPType, 1, 1) & Mid(oi.RefKPType, mNowHr + 1)
                oi.RefKPType = Mid(oi.RefKPType, 1, mNowHr - 1)
            End If

            ' The kitchen port is "P" plus the type, with the area inserted when mvKPbyArea is
            ' "Y". For example, area "3" and type "K1" give "P3K1".
            If mvKPbyArea = "Y" Then
                oi.KPort = "P" & sArea & oi.RefKPType
            Else
                oi.KPort = "P" & oi.RefKPType
            End If
            oi.ListNo = mvRow
            oi.TypeNo = VB.Val(strItem3(1))
            oi.OrderDate = mvTaiwanOrderDate
            oi.OrderPID = mvOrderPID
            oi.OrderTime = mvNowTime
            oi.OrderUserID = mvUserCode
            oi.Price = VB.Val(strItem3(4))
            oi.PriceCap = strItem3(8)
            oi.PriceType = strItem3(7)
            ' An empty price type defaults to "1".
            If Trim(oi.PriceType) = "" Then oi.PriceType = "1"
            oi.Qty = VB.Val(strItem3(5))

            oi.RefCheckNo = ""

            oi.Remark = strItem3(12)
            ' Remarks longer than 40 characters are cut to 40 unless msNoFixItemNote is "Y".
            ' Either way the full text is logged.
            If Len(oi.Remark) > 40 Then
                If msNoFixItemNote = "Y" Then
                    mvDesc = "備註欄>40碼(no fix):" & oi.ItemName & "-" & oi.Remark
                    bmBase.WriteLog(mvDesc, msLogFile)
                Else
                    mvDesc = "備註欄自動修正40碼:" & oi.ItemName & "-" & oi.Remark
                    bmBase.WriteLog(mvDesc, msLogFile)
                    oi.Remark = Mid(oi.Remark, 1, 40)
                End If
            End If
            oi.TblName = mvTblNo
            oi.TblSeq = mvSheetNo

            '調整TBLBAL
            If oi.DelMark = "" Then
                ' A line with no delete mark, a positive price and a zero amount is marked "f".
                If oi.Amt = 0 And oi.Price > 0 Then
                    oi.DelMark = "f"
                End If
            End If
            ' Names ending "*NS", or negative-price lines whose kitchen type is "NS", are folded
            ' into SX for S2/S3/SX and NS otherwise. Positive-price "*NS" items also map S1 to SN.
            ' "_NS" names remap only the S types and leave other types unchanged.
            If oi.Price < 0 Then
                If Right(oi.ItemName, 3) = "*NS" Or oi.RefKPType = "NS" Then
                    Select Case oi.ItemType
                        Case "S2", "S3", "SX"
                            oi.ItemType = "SX"
                        Case Else
                            oi.ItemType = "NS"
                    End Select
                End If
            Else
                If Right(oi.ItemName, 3) = "*NS" Then
                    Select Case oi.ItemType
                        Case "S2", "S3", "SX"
                            oi.ItemType = "SX"
                        Case "S1"
                            oi.ItemType = "SN"
                        Case Else
                            oi.ItemType = "NS"
                    End Select
                ElseIf Right(oi.ItemName, 3) = "_NS" Then
                    Select Case oi.ItemType
                        Case "S2", "S3", "SX"
                            oi.ItemType = "SX"
                        Case "S1"
                            oi.ItemType = "SN"
                    End Select
                End If
            End If
            oi.ServType = ""
            '2.4.7.6 UPD 自動加入外帶 *Start

            If InStr(1, oi.Remark, bmBase._T("外帶", "")) >= 1 Then
                ' The service type is take-out when the remark contains the take-out or delivery
                ' word. Failing that, it is take-out for areas 90 and up, the same threshold the
                ' numbering uses, or for tables whose name starts with the take-out or delivery
                ' word. Otherwise it stays empty.
                oi.ServType = bmBase._T("外帶", "")
            ElseIf InStr(1, oi.Remark, bmBase._T("外賣", "")) >= 1 Then
                oi.ServType = bmBase._T("外帶", "")
            Else
                If VB.Val(oh.AreaNo) >= 90 Then
                    oi.ServType = bmBase._T("外帶", "")
                Else
                    Select Case bmBase.LeftFS(oh.TblName, 2)
                        Case bmBase._T("外帶", ""), bmBase._T("外送", "")
                            oi.ServType = "外帶" '不改中文 20110712
                    End Select
                End If
            End If

            '2.4.7.6 ADD 外帶 END

            '2.3.34 UPD
            oi.POSID = mPOSID
            '2.3.34 END
            '2.3.35 ADD StoreID
            '2.4.5.22 UPD 加入範圍檢查
            If UBound(strItem3) > 14 Then
                ' A store ID in field 15 is used only if it has at most 24 characters.
                If Len(strItem3(15)) <= 24 Then
                    oi.StoreID = strItem3(15)
                End If
            Else
                oi.StoreID = ""
                ' Without field 15, and with mvGetCtrlFlag "Y", the menu item's ctrlflag is stored
                ' as the store ID. A value over 24 characters is replaced by an empty one.
                If mvGetCtrlFlag = "Y" Then
                    strCmd = "select ctrlflag from menuitem " & _
                        " where typeno = " & oi.TypeNo & "  " & _
                        " and itemname = " & bmBase.QuotStr(oi.ItemName, False)
                    rsTemp = mCnt.Execute(strCmd)
                    If Not rsTemp.EOF Then
                        oi.StoreID = rsTemp.Fields("CtrlFlag").Value & ""
                        If Len(oi.StoreID) > 24 Then oi.StoreID = ""
                    End If
                    rsTemp.Close()
                End If
            End If
            '2.3.35 End
            '2.3.70 Value START

            oi.UpdDate = ""
            '2.3.70 Value END

            If oi.AddNew(mCnt) = False Then
                ' A failed line insert rolls back the header and every earlier line of this
                ' request.
                mvDesc = "MsgOrderB_Add_OrderI fail:" & oh.OrderPID & "-" & oi.ItemName
                rStr = mvDesc
                bmBase.WriteLog(mvDesc, msLogFile)
                GoTo Error_Release
            End If
            '2.3.4 單點多出GO.FC角色 起 *Start
            If NSTmp <> "" And oi.KPort <> "補單" Then
                ' For a dual kitchen type, a second zero-priced copy is written with TypeNo 999,
                ' ".." appended to the name and the second port. It is written through FitsDB.goFC
                ' rather than mCnt, and a failure there is only logged; it does not abort the
                ' order.
                oi.TypeNo = 999
                oi.Price = 0
                oi.Amt = 0
                oi.ItemCode = ""
                oi.ItemName = oi.ItemName & ".."
                oi.KPort = "P" & NSTmp
                oi.RefKPType = NSTmp
                If oi.AddNew(FitsDB.goFC) = False Then
                    mvDesc = bmBase._T("新增多部門出單明細失敗.", "")
                    bmBase.WriteLog(mvDesc, msLogFile)
                End If
            End If
            '2.3.4 單點多出GO.FC角色 起 *END
        Next

        ' Commit happens only after every line is in. AutoTrans is then cleared so a later error
        ' cannot roll back committed work.
        mCnt.CommitTrans()
        AutoTrans = False
        mvDesc = bmBase._T("DB寫入完成", "") & mvOrderPID
        bmBase.WriteLog(mvDesc, msLogFile)
        ' oi still holds the last line filled in the loop. Its ID and time go out in NotifyEvent,
        ' or a warning goes out if the time is empty.
        If oi.OrderTime = "" Then
            mvDesc = bmBase._T("點單時間有問題", "") & oi.OrderPID
            bmBase.WriteLog(mvDesc, msLogFile)
            RaiseEvent NotifyEvent(mvDesc)
        Else
            mvDesc = "ORDER:" & oi.OrderPID & "," & oi.OrderTime
            RaiseEvent NotifyEvent(mvDesc)
        End If

        ' The success reply carries no message text.
        MsgOrderB = psAPID & psCmdType & "00000000"
        Exit Function
' Every failure after validation ends here. On Error Resume Next keeps a failing rollback from
' re-entering the handler, and rStr carries the reason into the 99000000 reply.
Error_Release:
        On Error Resume Next
        If AutoTrans Then mCnt.RollbackTrans()
        MsgOrderB = psAPID & psCmdType & "99000000" & rStr
        Exit Function
Error_Handler:
        ' Unexpected errors are recorded with the raw command, then routed through Error_Release
        ' so any open transaction is rolled back.
        bmBase.ErrorSave("MsgOrderB", "")
        bmBase.WriteLog(psCmd, msLogFile)
        GoTo Error_Release
        Resume Next

    End Function

End Class
