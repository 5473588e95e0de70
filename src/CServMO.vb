Option Compare Text
Imports System.Net.Sockets
Imports System.Threading
Imports ADODB
Partial Public Class CClientHandle
    Implements IDisposable

    Public Delegate Sub NotifyEventHandler(ByVal psMessage As String)
    Public Event NotifyEvent As NotifyEventHandler

    ''' <summary>
    ''' 收到客戶端退單設定
    ''' </summary>
    Private Function MsgReturnOrder(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String _
                                    , ByVal psCmd As String, ByRef pSock As NetworkStream) As String
        ' The command is tab separated: Rno of the order item, quantity to return, POS id (only
        ' its first four characters are kept), remark text, and optionally the ordering user,
        ' which defaults to the POS id. Replies go straight to pSock as APID + command type +
        ' "00000000" on success, or "99000000" plus a reason on rejection. The function itself
        ' always returns an empty string.
        Dim sAry() As String = Split(psCmd, vbTab)
        Dim dBeginDateTime As Date
        Dim iBetweenMinutes As Integer
        Dim sRejectItem As String
        Dim lRtc As Long = 0
        Dim rs As ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        Dim sOrderDate As String
        Dim sSendMessage As String = "", sMsg As String
        Dim sRet As String
        Dim iRno As Object
        Dim iQty As Object
        Dim iNewQty As Long
        Dim sSQL As String
        Dim uRecI As New ORDERI
        Dim vCheckDate As Object
        Dim sCheckNo As String
        Dim POSID As String
        Dim OrderUserID As String
        Dim vOPDate As Object
        Dim vItemName As Object
        Dim vPreQty As Object
        Dim TotalAmt As Object

        ' The operating date comes from the OPDATE parameter, or today's date when that parameter
        ' cannot be read.
        sCheckNo = ""
        If GetParamValue("OPDATE", sCheckNo, mCnt) = False Then
            sCheckNo = Format(Now, "yyyy-MM-dd")
        End If
        vOPDate = CVDate(sCheckNo)
        ' A command with fewer than four tab fields makes sAry(2) or sAry(3) raise an index error.
        ' Val turns a non-numeric Rno or quantity into 0.
        iRno = Val(sAry(0)) : iQty = Val(sAry(1)) : POSID = Left(sAry(2), 4)
        Dim sItemName As Object = sAry(3)
        If UBound(sAry) > 3 Then
            OrderUserID = sAry(4)
        Else
            OrderUserID = POSID
        End If
        sRejectItem = ""
        sSQL = "Select * from OrderI Where Rno = " & iRno
        rs = mCnt.Execute(sSQL)
        ' An unknown Rno is rejected before anything is written.
        If rs.EOF Then
            sRejectItem = _T("查不到原點單項目", "")
            WriteLog(sRejectItem & ":" & iRno, msLogFile)
            sSendMessage = psAPID & psCmdType & "99000000" & sRejectItem
            SendMessage(sSendMessage, pSock)
            Return ""
        Else
            ' DelMark does double duty. "D" marks a row that is itself a return entry. Any other
            ' value holds the quantity already returned from this line, and a blank counts as 0.
            vCheckDate = rs.Fields("DelMark").Value & ""
            vItemName = rs.Fields("ItemName").Value & ""
            vPreQty = Val(rs.Fields("Qty").Value & "")
        End If

        ' Return rows are written below with DelMark "D", so a return row can never be returned
        ' again.
        If vCheckDate = "D" Then
            sRejectItem = _T("本項目不可退單", "")
            WriteLog(sRejectItem & ":" & iRno, msLogFile)
            sSendMessage = psAPID & psCmdType & "99000000" & sRejectItem
            SendMessage(sSendMessage, pSock)
            Return ""
        End If
        ' The cumulative returned quantity is checked against the ordered quantity. Example:
        ' ordered Qty 3 with DelMark "1" and a request for 2 gives 3, which is accepted; a request
        ' for 3 gives 4, which is rejected.
        vCheckDate = iQty + Val(vCheckDate)
        If vCheckDate > vPreQty Then
            sRejectItem = _T("退菜數量超過已點數量", "")
            WriteLog(sRejectItem & ":" & iRno, msLogFile)
            sSendMessage = psAPID & psCmdType & "99000000" & sRejectItem
            SendMessage(sSendMessage, pSock)
            Return ""
        End If

        ' The new return row starts as a copy of the original line. Quantity, amount, time and
        ' user are overwritten further down.
        uRecI.DelMark = "D"
        uRecI.ItemCode = rs.Fields("ItemCode").Value & ""
        uRecI.ItemName = rs.Fields("ItemName").Value & ""
        uRecI.ItemType = rs.Fields("ItemType").Value & ""
        uRecI.KPort = rs.Fields("KPort").Value & ""
        uRecI.ListNo = Val(rs.Fields("ListNo").Value & "")
        uRecI.OrderDate = rs.Fields("OrderDate").Value & ""
        uRecI.OrderPID = rs.Fields("OrderPID").Value & ""
        uRecI.OrderTime = rs.Fields("OrderTime").Value & ""
        uRecI.OrderUserID = OrderUserID
        uRecI.POSID = POSID
        uRecI.Price = Val(rs.Fields("Price").Value & "")
        uRecI.PriceCap = rs.Fields("PriceCap").Value & ""
        uRecI.PriceType = rs.Fields("PriceType").Value & ""
        uRecI.Qty = Val(rs.Fields("Qty").Value & "")
        uRecI.RefCheckNo = rs.Fields("RefCheckNo").Value & ""
        uRecI.RefKPType = rs.Fields("RefKPType").Value & ""
        uRecI.Amt = Val(rs.Fields("Amt").Value & "")
        ' A non-empty remark from the client replaces the original line's remark.
        If sItemName <> "" Then
            uRecI.Remark = sItemName & ""
        Else
            uRecI.Remark = rs.Fields("Remark").Value & ""
        End If
        uRecI.ServType = rs.Fields("ServType").Value & ""
        uRecI.TblName = rs.Fields("TblName").Value & ""
        uRecI.TblSeq = Val(rs.Fields("TblSeq").Value & "")
        uRecI.TypeNo = Val(rs.Fields("TypeNo").Value & "")
        ' FileDate, not OrderTime, is the reference point for the return time limit.
        sOrderDate = rs.Fields("FileDate").Value & ""
        dBeginDateTime = CVDate(sOrderDate)

        ' This is the number of whole minutes since FileDate. APID "BK35" skips the limit. Any
        ' other caller is rejected once the elapsed minutes reach miReturnOrderTime; with a limit
        ' of 30, 29 minutes passes and 30 is rejected.
        iBetweenMinutes = DateDiff("n", dBeginDateTime, Now())
        If psAPID <> "BK35" AndAlso iBetweenMinutes >= miReturnOrderTime Then
            sRejectItem = _T("超過可退單時間", "")
            WriteLog(sRejectItem & ":" & CStr(iBetweenMinutes) & "/" & CStr(miReturnOrderTime) & ":" & iRno, msLogFile)
            sSendMessage = psAPID & psCmdType & "99000000" & sRejectItem
            SendMessage(sSendMessage, pSock)
            Return ""
        End If
        ' The client receives its success reply at this point; the writes below send no further
        ' reply.
        sSendMessage = psAPID & psCmdType & "00000000"
        SendMessage(sSendMessage, pSock)
        ' The original row's DelMark becomes the new cumulative returned quantity. UPDDate is
        ' stamped only when this request's quantity alone reaches the ordered quantity.
        sSQL = "update Orderi set DelMark =  " & vCheckDate
        If iQty >= uRecI.Qty Then
            sSQL &= " , UPDDate = " & gGetDate
        End If
        sSQL &= " Where RNo = " & iRno
        mCnt.Execute(sSQL)

        ' The return row carries negative figures. Example: Price 80 and a return of 2 give Qty -2
        ' and Amt -160. A line with a nonzero price but zero amount keeps Amt 0.
        uRecI.Qty = iQty * -1
        If uRecI.Price <> 0 And uRecI.Amt = 0 Then
        Else
            uRecI.Amt = iQty * uRecI.Price * -1
        End If
        uRecI.DelMark = "D"
        uRecI.OrderTime = Format(Now, "HH:mm:ss")          '因為同事免洗洗碗機客戶大多只打一項所於都會重複OrderTime必須重新填入現在時間
        ' If the insert fails, the function returns without recalculating the header total or
        ' raising a notification.
        If uRecI.AddNew(mCnt) = False Then Return ""

        ' The header total is recomputed from every open item row (OPDate is NULL) of the same
        ' OrderPID, so the negative row lowers OrderH.OrderAmt.
        sSQL = "Select Sum(Amt) as OrderAmt From OrderI "
        sSQL &= " WHERE OPDate is NULL "
        sSQL &= "   AND OrderPID = " & QuotStr(uRecI.OrderPID, False)

        rs2 = mCnt.Execute(sSQL)
        If rs2.EOF = False Then TotalAmt = Val(rs2.Fields("OrderAmt").Value & "")
        sSQL = "Update OrderH Set OrderAmt = " & Val(TotalAmt)
        sSQL &= " WHERE OPDate is NULL "
        sSQL &= "   AND OrderPID = " & QuotStr(uRecI.OrderPID, False)
        mCnt.Execute(sSQL)

        ' Listeners get "ORDER:<OrderPID>,<time>" using the freshly set OrderTime.
        If uRecI.OrderTime = "" Then
            sMsg = "點單時間有問題" & uRecI.OrderPID
            WriteLog(sMsg, msLogFile)

        Else
            sMsg = "ORDER:" & uRecI.OrderPID & "," & uRecI.OrderTime
            RaiseEvent NotifyEvent(sMsg)
        End If
        Return ""
    End Function

    Private msCntStrMenu As String
    Private msLogFile As String

    ''' <summary>
    ''' This is the shared connection used by the handler methods here. MsgServer uses it for every
    ''' command version other than "04".
    ''' </summary>
    Dim mCnt As ADODB.Connection

    ''' <summary>
    ''' psCmd is executed as a SQL statement and the number of affected records is reported back.
    ''' Version "04" runs against the permission database, whose connection is opened for this call
    ''' only and closed in Finally, even when Catch returns. The reply is APID + "SERVER" + "00" +
    ''' the row count in six digits; for example, 12 rows gives "000012".
    ''' </summary>
    Private Function MsgServer(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String) As String
        Dim iCnt As Long
        Dim cntSMenu As ADODB.Connection = Nothing
        Dim cntUse As ADODB.Connection
        Dim t As String, sResp As String

        t = ""
        iCnt = 0
        If psCmdVer = "04" Then
            If msCntStrMenu = "" Then
                sResp = psAPID & psCmdType & "99" & _T("未設定權限資料庫連接字串", "")
                Return sResp
            End If
            If ConnectADO(msCntStrMenu, cntSMenu, 7) = False Then
                WriteLog(msThreadID & "=>" & "Connect DB Fail !!", msLogFile)
                sResp = psAPID & psCmdType & "99" & _T("連接權限資料庫失敗", "")
                Return sResp
            End If
            cntUse = cntSMenu
        Else
            cntUse = mCnt
        End If

        iCnt = 0
        Try
            cntUse.Execute(psCmd, iCnt)

        Catch Q As Exception
            WriteLog(msThreadID & "=>" & _T("無法執行:", "") & psCmd, msLogFile)
            ' The failure reply echoes the statement that could not be executed.
            sResp = psAPID & psCmdType & "99" & _T("無法執行:", "") & psCmd
            Return sResp
        Finally
            If Not cntSMenu Is Nothing Then cntSMenu.Close()
        End Try
        ' A count of zero or less is reported as "000000".
        If iCnt > 0 Then
            t = Format(iCnt, "000000")
        Else
            t = "000000"
        End If

        sResp = psAPID & "SERVER" & "00" & t
        Return sResp
    End Function

    Private Function ConnectMenuDB() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' This value prefixes log lines so entries can be traced to the worker that wrote them.
    ''' </summary>
    Private msThreadID As String

    ''' <summary>
    ''' psCmd is split on ";". The first segment is the tab-separated header, starting with the
    ''' command (ADD, UPD or DEL) and the order number. Each later segment is one item line. The
    ''' result is APID + command type + "00000000" plus the order number on success, or "99000000"
    ''' plus a message on failure.
    ''' </summary>
    Private Function MsgPOrder(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String) As String
        On Error GoTo L1

        Dim sLog As String
        Dim iCnt As Integer
        Dim sAry() As String
        Dim sTmp() As String
        Dim sCmd As String
        Dim sMsgItem As String
        Dim iTotalGrp As Integer
        Dim sPORDER_No As String
        Dim uRecH As New PO_H
        Dim uRecI As PO_I
        Dim sSQL As String
        Dim iItemSeq As Integer
        Dim sOrderNo As String
        Dim iNo As Integer

        sAry = Split(psCmd, ";")

        sTmp = Split(sAry(0), vbTab)
        sCmd = sTmp(0)
        Dim sCheckDate As String
        Dim sYYYYMMDD As String
        Dim sMsg As String

        uRecH.OrderNo = Trim(sTmp(1))
        uRecH.TEL1 = sTmp(4)
        ' UPD replaces a whole order. It opens a transaction, deletes the header and items, and
        ' re-inserts them below under the same number. Only this path opens a transaction, which
        ' is why every rollback or commit is guarded by sCmd = "UPD".
        If sCmd = "UPD" Then
            If uRecH.OrderNo = "" Then
                MsgPOrder = psAPID & psCmdType & "99000000" & _T("刪除或修改訂單時,要有訂單編號", "")
                Exit Function
            Else
                mCnt.BeginTrans()
                sSQL = "delete from po_h where orderno = " & QuotStr(uRecH.OrderNo, False)
                mCnt.Execute(sSQL)
                sSQL = "delete from po_i where orderno = " & QuotStr(uRecH.OrderNo, False)
                mCnt.Execute(sSQL)
            End If
        Else
            ' DEL deletes nothing. It sets status to cancelled for every order whose number starts
            ' with the given text, optionally limited to a matching TEL1, and runs without a
            ' transaction.
            If sCmd = "DEL" Then
                sSQL = "update po_h set status = '已取消' "
                sSQL &= " where orderno like " & QuotStr(uRecH.OrderNo & "%", False)
                If uRecH.TEL1 <> "" Then
                    sSQL &= " And tel1 = " & QuotStr(uRecH.TEL1, False)
                End If
                sLog = "DEL:" & sSQL
                WriteLog(sLog, msLogFile)
                mCnt.Execute(sSQL)
                MsgPOrder = psAPID & psCmdType & "00000000"
                Exit Function
            End If
        End If
        ' Header fields 2 to 11 map to order type, customer (also used as ship-to name), phone,
        ' address, invoice name, invoice mark, ship date and time, paid amount and remark.
        uRecH.OrderType = sTmp(2)
        uRecH.CustName = sTmp(3)
        uRecH.ShipCustName = sTmp(3)
        uRecH.TEL1 = sTmp(4)
        uRecH.ShipAddr = sTmp(5)
        uRecH.INVCustName = sTmp(6)
        uRecH.INVMark = sTmp(7)
        uRecH.ShipDate = sTmp(8)
        uRecH.ShipTime = sTmp(9)
        uRecH.PayedAmt = ValFS(sTmp(10))
        uRecH.Remark = sTmp(11)
        uRecH.OrderDate = FormatFS(Now, "yyyy/MM/dd")
        uRecH.StoreID = gStoreID
        uRecH.Amt = 0
        If msPORDER_SourceID <> "" Then
            uRecH.SourceID = msPORDER_SourceID
        End If
        If msPORDER_ShipTerm <> "" Then
            uRecH.ShipTerm = msPORDER_ShipTerm
        End If
        sYYYYMMDD = FormatFS(Now, "yyyyMMdd")

        ' Numbering happens only for ADD with a blank number. The number is "MP" + yyyyMMdd + "-"
        ' + a four-digit sequence; for example, sequence 7 gives "MP<yyyyMMdd>-0007".
        If uRecH.OrderNo = "" And sCmd = "ADD" Then
            If GetNextXXNo("MPO", sYYYYMMDD, iNo, sOrderNo, mCnt) = False Then
                sMsg = _T("自動編號程序錯誤", "")
                WriteAPLog("LorraTix", "MsgPORDER", sMsg, mCnt)
                MsgPOrder = psAPID & psCmdType & "99000000" & sMsg
                Exit Function
            End If
            uRecH.OrderNo = "MP" & sYYYYMMDD & "-" & Format(iNo, "0000")

        End If

        ' The header is inserted with Amt 0. The real total is written after all items are saved.
        If uRecH.AddNew(mCnt) = False Then
            sLog = "MsgPORDER_Fail:(uRecH.AddNew)" & uRecH.OrderNo
            WriteLog(sLog, msLogFile)
            If sCmd = "UPD" Then mCnt.RollbackTrans()
            MsgPOrder = psAPID & psCmdType & "99000000" & _T("新增訂單失敗", "")
            Exit Function
        End If
        Dim sOrderTime As Object
        sOrderTime = Format(Now, "HH:mm:ss")

        ' A single PO_I instance is reused for every item, with each property it writes reassigned
        ' on every pass.
        uRecI = New PO_I

        ' Blank segments are skipped, but ListNo is the segment index, so skipped segments leave
        ' gaps in ListNo. Item fields 9 and 10 are not read.
        For iCnt = 1 To UBound(sAry)
            If Trim(sAry(iCnt)) = "" Then Continue For

            uRecI.OrderDate = uRecH.OrderDate
            uRecI.ShipDate = uRecH.ShipDate
            uRecI.OrderNo = uRecH.OrderNo
            uRecI.POSID = uRecH.POSID
            uRecI.SourceID = uRecH.SourceID
            uRecI.StoreID = uRecH.StoreID
            uRecI.OrderType = uRecH.OrderType

            sTmp = Split(sAry(iCnt), vbTab)

            uRecI.TypeNo = CLng(ValFS((sTmp(0))))

            uRecI.ItemName = sTmp(1)
            uRecI.ItemType = sTmp(2)
            uRecI.Price = ValFS(sTmp(3))
            uRecI.Qty = CLng(ValFS(sTmp(4)))
            uRecI.Amt = ValFS(sTmp(5))
            uRecI.PriceType = sTmp(6)
            ' A blank price type defaults to "1".
            If Trim(uRecI.PriceType) = "" Then
                uRecI.PriceType = "1"
            End If
            uRecI.PriceCap = CStr(sTmp(7))
            uRecI.KPType = sTmp(8)
            uRecI.KPType = UCase(uRecI.KPType)
            uRecI.POSID = ""
            uRecI.DelMark = ""
            uRecI.Remark = sTmp(11)
            uRecI.ItemCode = sTmp(12)
            uRecI.ListNo = iCnt
            uRecH.Amt = uRecH.Amt + ValFS(uRecI.Amt)



            If uRecI.AddNew(mCnt) = False Then
                sLog = "MsgPORDER_Fail:(uRecI.AddNew)" & uRecI.ItemName
                WriteLog(sLog, msLogFile)
                If sCmd = "UPD" Then mCnt.RollbackTrans()
                MsgPOrder = psAPID & psCmdType & "99000000" & _T("新增訂單明細失敗", "")
                Exit Function
            End If
        Next
        ' The header amount is the sum of the item Amt values accumulated in the loop.
        sSQL = "update po_h set amt = " & uRecH.Amt & " where orderno = " & QuotStr(uRecH.OrderNo, False)
        mCnt.Execute(sSQL)
        If sCmd = "UPD" Then mCnt.CommitTrans()

        sMsgItem = "PO_NO:" & uRecH.OrderNo
        RaiseEvent NotifyEvent(sMsgItem)

        MsgPOrder = psAPID & psCmdType & "00000000" & uRecH.OrderNo

L0:
        On Error GoTo 0
        Exit Function
' The error handler logs through ErrorSave and switches to Resume Next so a failing rollback
' cannot re-enter the handler. It rolls back the UPD transaction, sets the failure reply and
' leaves through L0.
L1:
        ErrorSave("MsgPORDER", "")
        On Error Resume Next
        If sCmd = "UPD" Then mCnt.RollbackTrans()
        MsgPOrder = psAPID & psCmdType & "99000000" & _T("新增訂單失敗", "")
        GoTo L0
        Resume Next
    End Function


End Class
''' <summary>
''' CServMO owns one TCP listener and a fixed pool of CClientHandle workers, and re-raises each
''' worker's NotifyEvent as its own.
''' </summary>
Public Class CServMO
    Private sockServer As TcpListener
    Private miPortNo As Integer
    Private msUTF8MODE As String
    Private msCntStr As String
    Const ENDCHAR As Byte = 3
    Const MAX_THREAD = 20
    ''' <summary>
    ''' The arrays have indices 0 to MAX_THREAD, which gives 21 slots. A ThreadCount above 21 raises
    ''' an index error in StartServ.
    ''' </summary>
    Dim tHandle(MAX_THREAD) As Thread
    Dim oHandle(MAX_THREAD) As CClientHandle
    Dim miThreadCount As Integer
    Dim msCntStrMenu As String
    Public Event NotifyEvent As CClientHandle.NotifyEventHandler

    ''' <summary>
    ''' Listens on the INI's PortNo and starts ThreadCount handlers, each accepting clients on its
    ''' own background thread; their messages are passed on through NotifyEvent.
    ''' </summary>
    Sub StartServ()
        miPortNo = Val(getIni("PARAM", "PortNo"))
        miThreadCount = Val(getIni("PARAM", "ThreadCount"))
        msUTF8MODE = UCase(getIni("PARAM", "UTF8MODE"))
        msCntStr = gCntStr
        msCntStrMenu = getIni("PARAM", "GCNTMENU")
        ' The listener binds every interface. The same listener is handed to every handler, so all
        ' handlers accept clients from it concurrently.
        sockServer = New TcpListener(Net.IPAddress.Any, miPortNo)
        sockServer.Start()
        For i As Integer = 0 To miThreadCount - 1
            oHandle(i) = New CClientHandle(sockServer, miPortNo, "T" & (i + 1), msCntStr, msCntStrMenu, msUTF8MODE)
            AddHandler oHandle(i).NotifyEvent, Sub(psMessage As String) RaiseEvent NotifyEvent(psMessage)
            ' Background threads do not keep the process alive at exit.
            tHandle(i) = New Thread(AddressOf oHandle(i).RunHandle) With {.IsBackground = True}
            tHandle(i).Start()
        Next
    End Sub

    ''' <summary>
    ''' StopServ disposes each handler, releases its thread reference, and then stops the listener.
    ''' An exception at any step skips the remaining steps and is recorded through ErrorSave.
    ''' </summary>
    Sub StopServ()
        Dim i As Integer
        Try
            For i = 0 To miThreadCount - 1
                oHandle(i).Dispose()
                tHandle(i) = Nothing
            Next
            sockServer.Stop()
        Catch ex As Exception
            ErrorSave("StopServer", "")
        End Try
    End Sub
End Class
