Partial Public Class CClientHandle
    Implements IDisposable

    ''' <summary>
    ''' Declared As Object, unlike miReturnOrderTime, so its use is late bound and arithmetic on it
    ''' needs a value convertible to a number at run time.
    ''' </summary>
    Private miMaxOrderTime As Object
    Private msJP2BIG5 As String
    Private disposedValue As Boolean 'To detect redundant calls

    Const Version = "1.0"

    Private msKPCheck As String
    Private miPortNo As Integer
    Private msOpenTableCheck As String
    Private msCntStr As String
    Private sockServer As System.Net.Sockets.TcpListener
    Private sockClient As System.Net.Sockets.TcpClient
    Private moFC As FitsConnection
    ''' <summary>
    ''' Typed as Byte, so it compares directly against raw socket bytes without any text encoding.
    ''' </summary>
    Const ENDCHAR As Byte = 3
    Private msErrFile As String
    Private mbHoldOrder As Boolean
    Const RECORD_END As String = ";"
    Private msPrintPO As String
    Private msCustCode As String
    Private mvPrintKListENG As Object

    '連線密碼檢查: 內容為密碼, 與 INI TCPPWD (預設 1111) 比對
    Private Function MsgTCPCNT(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String) As String
        Dim sErr As String
        If psCmd = msTCPPWD Then Return psAPID & psCmdType & "00000000"
        sErr = _T("連線密碼錯誤", "")
        WriteLog(msThreadID & "=>" & sErr, msLogFile)
        Return psAPID & psCmdType & "99000000" & sErr
    End Function

    ' CustCode=TB 點餐: 格式同 ORDERB. HoldOrder 只被讀入, 其他程式沒有用到, 看不出 TB 的差異, 交給 MsgOrderB
    Private Function MsgOrderTB(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String, ByRef pSock As System.Net.Sockets.NetworkStream) As String
        Return MsgOrderB(psAPID, psCmdType, psCmdVer, psCmd, pSock)
    End Function

    ' 使用者密碼檢查: UserID + Tab + 密碼, 查權限資料庫 ID_User (UserPwd 以 IDCryptB 存放)
    Private Function MsgCheckUser(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String) As String
        On Error GoTo ErrorHandler
        Dim aCmd() As String
        Dim sErr As String = ""
        Dim lvCnt As ADODB.Connection = Nothing
        Dim rs As ADODB.Recordset
        ' Appending a tab before splitting makes aCmd have at least two elements, so aCmd(1)
        ' exists and is empty when no password was sent.
        aCmd = Split(psCmd & vbTab, vbTab)
        If msCntStrMenu = "" Then
            sErr = _T("未設定權限資料庫連接字串", "")
        ElseIf ConnectADO(msCntStrMenu, lvCnt, 7) = False Then
            sErr = _T("連接權限資料庫失敗", "")
        Else
            ' The UserID is bound to the ? parameter rather than concatenated into the SQL.
            rs = CmdExecute(lvCnt, "Select UserPwd From ID_User Where UserID = ?", aCmd(0))
            If rs.EOF Then
                sErr = _T("查無此使用者", "") & ":" & aCmd(0)
            ElseIf Trim(rs.Fields("UserPwd").Value & "") <> IDCryptB(aCmd(1)) Then
                sErr = _T("密碼錯誤", "") & ":" & aCmd(0)
            End If
        End If
' Both the normal path and the error handler end here: the connection is closed if it was opened,
' then an empty sErr gives the "00000000" reply and anything else gives "99000000" plus the
' message.
PartExit:
        On Error Resume Next
        If Not lvCnt Is Nothing Then lvCnt.Close()
        If sErr = "" Then Return psAPID & psCmdType & "00000000"
        WriteLog(msThreadID & "=>" & sErr, msLogFile)
        Return psAPID & psCmdType & "99000000" & sErr
ErrorHandler:
        ' Setting sErr here makes PartExit return the failure reply.
        sErr = _T("處理錯誤", "") & Err.Description
        ErrorSave("MsgCheckUser", "")
        GoTo PartExit
        Resume Next
    End Function

    ' 讀取使用者: UserID, 回傳 ID_User 該筆, 格式同 SELECT (由 MsgSelect 以權限資料庫產生)
    Private Function MsgGetUser(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String) As String
        Dim sUserID As String, sRet As String, sErr As String
        sUserID = Split(psCmd, vbTab)(0)
        ' Only the first tab field is used as the UserID. The version passed on keeps the first
        ' character of psCmdVer and forces the second to "4".
        sRet = MsgSelect(psAPID, psCmdType, Left(psCmdVer, 1) & "4", "Select * From ID_User Where UserID = ?", sUserID)
        ' 有資料時 MsgSelect 回 APID SELECT 00 000000 ... ;RECORD_n, 查無資料時沒有 ;RECORD_
        If InStr(sRet, ";RECORD_") > 0 And Right(sRet, 9) <> ";RECORD_0" Then
            ' Mid(sRet, 11) drops the first 10 characters, the prefix MsgSelect put in front of
            ' its status, and the caller's APID and command type replace them.
            Return psAPID & psCmdType & Mid(sRet, 11)
        End If
        sErr = _T("查無此使用者", "") & ":" & sUserID
        ' Characters 11-12 hold the status code. For status "06", the text after the 10-character
        ' prefix and 8-digit status block, starting at position 19, replaces the not-found
        ' message.
        If Mid(sRet, 11, 2) = "06" Then sErr = Mid(sRet, 19)
        WriteLog(msThreadID & "=>" & sErr, msLogFile)
        Return psAPID & psCmdType & "99000000" & sErr
    End Function

    ' 催菜: OrderPID + Tab + ORDERI RNo 清單 (逗號分隔), 每個出單部門 (KPort) 在同名印表機印催菜單
    Private Function MsgKPFire(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String, ByRef pSock As System.Net.Sockets.NetworkStream) As String
        On Error GoTo ErrorHandler
        Dim aCmd() As String, v As String
        Dim sRNo As String = "", sErr As String = "", sKPort As String, lRNo As New List(Of Object)
        Dim rs As ADODB.Recordset
        ' aCmd(1) must exist. A command without a tab raises an error that ends in ErrorHandler.
        aCmd = Split(psCmd, vbTab)
        For Each v In Split(aCmd(1), ",")
            If Trim(v) = "" Then Continue For
            ' Val followed by CLng turns non-numeric entries into 0 instead of failing. For
            ' example, "12,x" yields 12 and 0.
            lRNo.Add(CLng(Val(v)))
        Next
        sRNo = String.Join(",", lRNo)
        If sRNo = "" Then
            sErr = _T("沒有催菜品項", "")
            GoTo PartExit
        End If
        ' The query gets one ? placeholder per RNo, and each value is bound from lRNo. Only rows
        ' with a null OPDate and a non-empty KPort count, and Distinct makes each port print once.
        rs = CmdExecute(mCnt, "Select Distinct KPort From OrderI Where OPDate is null And KPort <> '' And RNo in ( " & String.Join(",", lRNo.Select(Function(x) "?")) & " )", lRNo.ToArray())
        If rs.EOF Then
            sErr = _T("查不到催菜品項", "") & ":" & sRNo
            GoTo PartExit
        End If
        Do While Not rs.EOF
            sKPort = rs.Fields("KPort").Value & ""
            WriteLog("KPFire:" & aCmd(0) & "/" & sKPort & "/" & sRNo, msLogFile)
            ' The port name is passed as both the first and the last argument, matching the rule
            ' that each port prints on the printer of the same name.
            PrintFire_MO(sKPort, aCmd(0), sRNo, sKPort)
            rs.MoveNext()
        Loop
        ' Success returns here, so PartExit is reached only with an error message set.
        Return psAPID & psCmdType & "00000000"
PartExit:
        On Error Resume Next
        WriteLog(msThreadID & "=>" & sErr, msLogFile)
        Return psAPID & psCmdType & "99000000" & sErr
ErrorHandler:
        sErr = _T("處理錯誤", "") & Err.Description
        ErrorSave("MsgKPFire", "")
        WriteLog(psCmd, msLogFile)
        GoTo PartExit
        Resume Next
    End Function

    ' 預點單: ORDERB 的表頭/明細寫入 PO_H/PO_I, 單號 MP+yyyyMMdd-0000 (同 MsgPOrder), psOrderNo 傳回單號
    Private Function MPO_Order(ByVal psCmd As String, ByVal psOrderDate As String, ByVal psYYYYMMDD As String, _
                               ByRef psOrderNo As String, ByRef psErrMsg As String) As Boolean
        On Error GoTo ErrorHandler
        Dim aRec() As String, lc() As String
        Dim uRecH As New PO_H
        Dim uRecI As New PO_I
        Dim iNo As Integer, sNoStr As String = "", K As Integer
        Dim bTrans As Boolean
        MPO_Order = False
        ' Record 0 is the header. Every later semicolon-separated record is one detail line.
        aRec = Split(psCmd, ";")
        lc = Split(aRec(0), vbTab)
        If GetNextXXNo("MPO", psYYYYMMDD, iNo, sNoStr, mCnt) = False Then
            psErrMsg = _T("自動編號程序錯誤", "")
            WriteAPLog("LorraTix", "MPO_Order", psErrMsg, mCnt)
            Exit Function
        End If
        ' With iNo = 7, the order number becomes "MP" & psYYYYMMDD & "-0007".
        uRecH.OrderNo = "MP" & psYYYYMMDD & "-" & Format(iNo, "0000")
        uRecH.OrderType = "MPO"
        uRecH.OrderDate = psOrderDate
        uRecH.ShipDate = psOrderDate
        uRecH.ShipTime = Format(Now, "HH:mm")
        uRecH.CustName = lc(2)
        uRecH.ShipCustName = lc(2)
        uRecH.Amt = ValFS(lc(4))
        uRecH.PayedAmt = "0"
        uRecH.MiscAmt = "0"
        uRecH.UserID = lc(5)
        ' Only the last four characters of header field 6 are kept as POSID.
        uRecH.POSID = Right(lc(6), 4)
        ' Remark comes from field 11 when the header has more than 11 fields, or from field 7 when
        ' it has exactly 8. Otherwise Remark is left unset.
        If UBound(lc) > 10 Then uRecH.Remark = lc(11)
        If UBound(lc) = 7 Then uRecH.Remark = lc(7)
        uRecH.StoreID = gStoreID
        uRecH.SourceID = msPORDER_SourceID
        uRecH.ShipTerm = msPORDER_ShipTerm
        ' bTrans records that a transaction is open, so PartExit knows whether a rollback is
        ' needed.
        mCnt.BeginTrans()
        bTrans = True
        If uRecH.AddNew(mCnt) = False Then
            psErrMsg = _T("新增訂單失敗", "") & ":" & uRecH.OrderNo
            GoTo PartExit
        End If
        ' Blank records, such as the empty element after a trailing ";", are skipped. Because
        ' ListNo is K, a skipped record leaves a gap in the numbering.
        For K = 1 To UBound(aRec)
            If Trim(aRec(K)) = "" Then Continue For
            ' One PO_I object is reused for every line, and each field is reassigned on every
            ' pass.
            lc = Split(aRec(K), vbTab)
            uRecI.OrderNo = uRecH.OrderNo
            uRecI.OrderType = uRecH.OrderType
            uRecI.OrderDate = uRecH.OrderDate
            uRecI.ShipDate = uRecH.ShipDate
            uRecI.ShipTime = uRecH.ShipTime
            uRecI.POSID = uRecH.POSID
            uRecI.SourceID = uRecH.SourceID
            uRecI.StoreID = uRecH.StoreID
            uRecI.UserID = uRecH.UserID
            uRecI.ListNo = K
            uRecI.TypeNo = Val(lc(1))
            uRecI.ItemName = lc(2)
            uRecI.ItemType = lc(3)
            uRecI.Price = Val(lc(4))
            uRecI.Qty = Val(lc(5))
            uRecI.Amt = Val(lc(6))
            uRecI.PriceType = lc(7)
            If Trim(uRecI.PriceType) = "" Then uRecI.PriceType = "1"
            uRecI.PriceCap = lc(8)
            ' Each detail record needs at least 15 tab fields (index 14). A shorter one raises an
            ' error, which the handler turns into a rollback.
            uRecI.DelMark = lc(11)
            uRecI.Remark = lc(12)
            uRecI.ItemCode = lc(13)
            uRecI.KPType = UCase(lc(14))
            ' After upper-casing, one leading "-" is stripped from KPType.
            If Left(uRecI.KPType, 1) = "-" Then uRecI.KPType = Mid(uRecI.KPType, 2)
            If uRecI.AddNew(mCnt) = False Then
                psErrMsg = _T("新增訂單明細失敗", "") & ":" & uRecI.ItemName
                GoTo PartExit
            End If
        Next
        ' The flag is cleared right after commit, so a later error cannot trigger a rollback of
        ' committed rows.
        mCnt.CommitTrans()
        bTrans = False
        psOrderNo = uRecH.OrderNo
        ' The order number is announced only after the commit succeeds, prefixed with "PO_NO:".
        RaiseEvent NotifyEvent("PO_NO:" & psOrderNo)
        Return True
PartExit:
        On Error Resume Next
        ' Any failure returns False, since the function value was set to False at the start and
        ' PartExit leaves it unchanged.
        If bTrans Then mCnt.RollbackTrans()
        WriteLog("MPO_Order Error:" & psErrMsg, msLogFile)
        Exit Function
ErrorHandler:
        ' The run-time error text replaces any earlier message, and the raw command is logged for
        ' diagnosis.
        psErrMsg = Err.Description
        ErrorSave("MPO_Order", "")
        WriteLog(psCmd, msLogFile)
        GoTo PartExit
        Resume Next
    End Function
End Class
