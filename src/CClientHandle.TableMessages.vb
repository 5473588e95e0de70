' Opens dining tables and reports on open ones, each handler answering with psAPID and psCmdType
' followed by an eight-character status, "00000000" for success and other codes for errors with a
' message appended. Opening a table reads the OPDATE parameter and checks each "#"-separated table
' against tblinfo and against unbilled OrderH rows. It then draws a sequence number with
' GetNextXXNo until the OrderPID is unused, bumps TBLINFO.SeqCount, and writes an ORDERH header
' followed by a zero-priced opening ORDERI line. All handlers share the connection mCnt and the
' log file msLogFile, and MsgOPNTBL and MsgORDLST raise NotifyEvent so listeners can react to an
' opened table or a print request. Option Compare Text makes string tests such as "C" and "MPO"
' case-insensitive.
Option Compare Text

Imports System.xml
Imports ADODB


Partial Public Class CClientHandle
    Implements IDisposable




    '開桌異動 
    Private Function MsgOpenTB(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String) As String
        ' psCmd is comma-separated: member number, "#"-separated table names, customer count, fact
        ' count and net count. Fewer than five fields makes the indexing below raise, which sends
        ' control to eHandle and a "99" reply. An unknown or checking-out table, or a numbering
        ' failure, is only logged and skipped. An already-open table or a failed opening line
        ' aborts the whole request.
        On Error GoTo eHandle
        Dim aCmd() As String
        Dim aTbls() As String
        Dim bChange As Boolean
        Dim iCustCount As Integer
        Dim lStep As Integer
        Dim rs As ADODB.Recordset
        Dim sTblName, sCustCount, sTblNo As String
        Dim sCustCountFact As String
        Dim sCustCountNet As String
        Dim sErrMsg As String = ""
        Dim sLog As String
        Dim sMemberNo, sPriceType, sRemark As String
        Dim sMsgOut As String = ""
        Dim sSQL As String
        Dim sStatus As String
        Dim iTblSeq As Integer
        Dim ooH As ORDERH
        Dim ooI As ORDERI
        Dim sOpDate As Object
        Dim sOPTime As String
        Dim sOrderPID, sOrderTime As String
        Dim vOPDate As Object
        Dim vOrderTime As Object
        Dim sTmp As String = ""
        sOrderTime = ""
        aCmd = Split(psCmd, ",")
        ' A missing or non-date OPDATE falls back to the current date, and both branches normalise
        ' to yyyy-MM-dd for OrderDate. sTmp holds the same day as yyyyMMdd and is the date key
        ' passed to GetNextXXNo.
        If GetParamValue("OPDATE", sOrderTime, mCnt) = False Then
            sOrderTime = ""
        End If
        If IsDate(sOrderTime) = True Then
            sOpDate = CVDate(sOrderTime)
            sOrderTime = Format(CVDate(sOpDate), "yyyy-MM-dd")
        Else
            sOpDate = Now
            sOrderTime = Format(CVDate(sOpDate), "yyyy-MM-dd")
        End If
        sTmp = Format(sOpDate, "yyyyMMdd")
        bChange = False
        sMemberNo = aCmd(0)
        sTblName = aCmd(1)
        sCustCount = aCmd(2)
        sCustCountFact = aCmd(3)
        sCustCountNet = aCmd(4)
        ' Val and ValFS turn the text counts into numbers, so counts "3" and "2" give a CustTotal
        ' of 5, while CustCount01 and CustCount02 keep the two parts separately.
        iCustCount = Val(sCustCount) + ValFS(sCustCountFact)
        ' Empty pieces are skipped in the loop, so "A1##A2#" opens only A1 and A2.
        aTbls = Split(sTblName, "#")
        ooH = New ORDERH
        ooI = New ORDERI
        sLog = ""
        sOPTime = ""
        '先寫orderH 再 in loop event call
        vOrderTime = Format(Now, "HH:mm:ss")

        ' The same ooH and ooI instances are refilled for every table, so each pass must set every
        ' field it relies on.
        For i As Integer = 0 To aTbls.Length - 1
            If aTbls(i) = "" Then
                Continue For
            End If
            sSQL = "Select Status, AreaNo, TblNo  From tblinfo "
            sSQL = sSQL & " Where  TblName = " & QuotStr(aTbls(i), False)
            rs = mCnt.Execute(sSQL)
            If rs.EOF Then
                WriteLog(aTbls(i) & _T("本桌號不存在", ""), msLogFile)
            Else
                sStatus = rs.Fields(0).Value & ""
                Dim sAreaNo As String = rs.Fields(1).Value & ""
                Dim sTblNo1 As String = rs.Fields(2).Value & ""
                ' A table in status "C" is only logged and skipped, and the request can still end
                ' with the success code.
                If sStatus = "C" Then
                    sLog = _T("桌號在結帳狀態:", "") & aTbls(i)
                    WriteLog(sLog, msLogFile)
                    WriteAPLog("LorraTix", "MsgOpenTB", _T("本桌已在結帳狀態,不可開桌", ""), mCnt)
                Else
                    ' A header with a null OPDate and an empty BillTime counts as an open table.
                    ' Finding one aborts the request with "99", and tables opened earlier in the
                    ' same request stay open.
                    sSQL = "Select Rno , OrderPID ,TblSeq, CheckNo  From OrderH "
                    sSQL = sSQL & " Where opdate is null "
                    sSQL = sSQL & "   And BillTime = '' "
                    sSQL = sSQL & "   And TblName = " & QuotStr(aTbls(i), False)
                    sSQL = sSQL & " order by tblseq desc "
                    rs = mCnt.Execute(sSQL)
                    Dim sXX As String
                    If Not rs.EOF Then
                        sLog = _T("桌號已開桌:", "") & aTbls(i)
                        WriteLog(sLog, msLogFile)
                        sErrMsg = sLog
                        GoTo PartExit
                    End If
                    sTmp = Format(sOpDate, "yyyyMMdd")
                    ' Picks the numbering key. "OH" is used when one shared sequence is
                    ' configured, areas 90 and above share one key per area, and other tables get
                    ' area plus table number. For example, area 3 table 12 gives "0312", and area
                    ' 95 gives "9500".
                    If msSingleSEQ = "Y" Then
                        sXX = "OH"
                    Else
                        If ValFS(sAreaNo) >= 90 Then
                            sXX = Format(ValFS(sAreaNo), "00") & "00"
                        Else
                            sXX = Format(ValFS(sAreaNo), "00") & Format(ValFS(sTblNo1), "00")
                        End If

                    End If
                    ' Draws numbers until table name plus sequence is not held by an unposted
                    ' header. Table "A1" with sequence 7 gives "A1-7", and a collision is logged
                    ' and retried. If GetNextXXNo fails, the table is skipped entirely.
                    Do While True
                        If GetNextXXNo(sXX, sTmp, iTblSeq, sOPTime, mCnt) = False Then
                            sLog = aTbls(i) & _T("自動編號程序錯誤", "")
                            WriteLog(sLog, msLogFile)
                            WriteAPLog("LorraTix", "MsgOpenTB", sLog, mCnt)
                            Continue For
                        Else
                            sOrderPID = aTbls(i) & "-" & iTblSeq
                            sSQL = "Select OrderPID From OrderH "
                            sSQL = sSQL & " WHERE OPDate is NULL  "
                            sSQL = sSQL & "  AND OrderPID = " & QuotStr(sOrderPID, False)
                            rs = mCnt.Execute(sSQL)
                            If Not rs.EOF Then
                                sLog = aTbls(i) & _T("自動編號重覆", "")
                                WriteLog(sLog & ":" & sOrderPID, msLogFile)
                            Else
                                Exit Do
                            End If

                        End If
                    Loop
                    With ooH
                        .AreaNo = sAreaNo
                        .BillTime = ""
                        .CheckNo = ""
                        .CustTotal = iCustCount
                        .OrderAmt = "0"
                        .OrderDate = sOrderTime
                        .OrderPID = sOrderPID
                        .POSID = gPOSID
                        .Remark = sMemberNo
                        .ServID = "InLine"
                        .StoreID = gStoreID
                        .TblName = aTbls(i)
                        .TblNo = sTblNo1
                        .TblSeq = iTblSeq
                        .UserID = "InLine"
                        .CustCount01 = Val(sCustCount)
                        .CustCount02 = Val(sCustCountFact)
                        .CustCount03 = "0"
                        .CustCount04 = "0"
                    End With

                    ' The conditional update sets SeqCount to 1 only when it is zero or below. If
                    ' that does not touch exactly one row, the counter is incremented instead, so
                    ' the first opening after a reset yields 1 and later ones count up.
                    ' vRecAffected is not declared here, so it holds whatever the last Execute
                    ' reported.
                    sSQL = "UPDATE TBLINFO SET SeqCount =  1 " & _
                           " WHERE TblName = " & QuotStr(aTbls(i), False) & _
                           "  and seqcount <= 0 "
                    mCnt.Execute(sSQL, vRecAffected)
                    If vRecAffected <> 1 Then
                        sLog = _T("更新桌次輪序失敗", "") & ": " & sOrderPID
                        WriteLog(sLog, msLogFile)
                        WriteAPLog("LorraTix", "MsgOpenTB", sLog, mCnt)
                        sSQL = "UPDATE TBLINFO SET SeqCount =  SeqCount + 1 " & _
                               " WHERE TblName = " & QuotStr(aTbls(i), False)
                        mCnt.Execute(sSQL, vRecAffected)
                    End If
                    ' The header must exist before the opening line is written, because the line
                    ' reuses its OrderPID, TblName and TblSeq. A failed header insert is logged
                    ' and that table gets no opening line.
                    If ooH.AddNew(mCnt) = False Then
                        sLog = "MsgOrderB_Add_OrderH fail:" & sOrderPID
                        sErrMsg = sLog
                        WriteLog(sLog, msLogFile)
                    Else
                        '2017/01/18增加orderi開桌
                        With ooI
                            ' The opening line is a single free item of type "-" with ListNo 1.
                            ' Its Remark carries the net customer count from the command.
                            .Amt = 0
                            .AvailQty = ""
                            .CtrlFlag = ""
                            .DelMark = ""
                            .ItemCode = ""
                            .ItemName = "開桌"
                            .ItemRemark = ""
                            .ItemType = "-"
                            .OrderPID = ooH.OrderPID
                            .OrderDate = sOrderTime
                            .KPMark = ""
                            .KPort = ""
                            .KSMark = ""
                            .RefKPType = ""
                            .ListNo = "1"
                            .OPDate = ""
                            .OrderTime = vOrderTime
                            .OrderUserID = "InLine"
                            .POSID = gPOSID
                            .Price = "0"
                            .PriceCap = ""
                            .PriceType = "1"
                            .Qty = "1"
                            .RefCheckNo = ""
                            .Remark = sCustCountNet
                            .ServType = ""
                            .StoreID = gStoreID
                            .TblName = ooH.TblName
                            .TblSeq = ooH.TblSeq
                            .TypeNo = "0"
                            .UserID = "InLine"
                        End With
                        If ooI.AddNew(mCnt) = False Then
                            sLog = "MsgOrderB_Add_OrderI fail:" & ooH.OrderPID & "-" & ooI.ItemName
                            sErrMsg = sLog
                            WriteLog(sLog, msLogFile)
                            GoTo PartExit
                        End If
                    End If
                End If
            End If
        Next
        ' The log names only the last OrderPID drawn, even when several tables were opened.
        sLog = _T("DB寫入完成", "") & sOrderPID
        WriteLog(sLog, msLogFile)
        sMsgOut = psAPID & psCmdType & "00000000"
        Return sMsgOut
' On Error Resume Next keeps a fault while building the error reply from re-entering eHandle. The
' reply is "99" followed by whatever sErrMsg holds, which is empty for runtime errors.
PartExit:
        On Error Resume Next
        sMsgOut = psAPID & psCmdType & "99000000" & sErrMsg
        MsgOpenTB = sMsgOut
        Exit Function
eHandle:
        ' Any runtime error, such as a short psCmd, is saved, and the raw command is logged so the
        ' failing input can be replayed.
        ErrorSave("MsgOpenTB", "")
        WriteLog(psCmd, msLogFile)
        GoTo PartExit
        Resume Next
    End Function
    '開桌異動 
    Private Function MsgOPNTBL(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String) As String
        ' psCmd is tab-separated: member number, tables, customer count, optional fact count
        ' (default "0") and optional remark (default the member number). Unlike MsgOpenTB, the
        ' first failing table stops the request with its own code: 91 for an unknown table, 92 for
        ' one already open, 93 for a numbering failure and 94 for a failed header insert. Tables
        ' before it stay open, and status "C" is not checked.
        On Error GoTo eHandle
        Dim aCmd() As String
        Dim aTbls() As String
        Dim bChange As Boolean
        Dim iCustCount As Integer
        Dim lStep As Integer
        Dim rs As ADODB.Recordset
        Dim sTblName, sCustCount, sTblNo As String
        Dim sCustCountFact As String
        Dim sCustCountNet As String
        Dim sErrMsg As String = ""
        Dim sLog As String
        Dim sMemberNo, sPriceType, sRemark As String
        Dim sMsgOut As String = ""
        Dim sSQL As String
        Dim sStatus As String
        Dim iTblSeq As Integer
        Dim ooH As ORDERH
        Dim ooI As ORDERI
        Dim sOpDate As Object
        Dim sOPTime As String
        Dim sOrderPID, sOrderTime As String
        Dim vOPDate As Object
        Dim vOrderTime As Object
        Dim sTmp As String = ""
        Dim sClientURL As String = ""
        Dim sMsg As String
        Dim sServID As String
        Dim iTmp As Integer
        sOrderTime = ""
        aCmd = Split(psCmd, vbTab)
        If GetParamValue("OPDATE", sOrderTime, mCnt) = False Then
            sOrderTime = ""
        End If
        If IsDate(sOrderTime) = True Then
            sOpDate = CVDate(sOrderTime)
            sOrderTime = Format(CVDate(sOpDate), "yyyy-MM-dd")
        Else
            sOpDate = Now
            sOrderTime = Format(CVDate(sOpDate), "yyyy-MM-dd")
        End If
        sTmp = Format(sOpDate, "yyyyMMdd")
        bChange = False
        sMemberNo = aCmd(0)
        sTblName = aCmd(1)
        sCustCount = aCmd(2)
        If UBound(aCmd) > 2 Then
            sCustCountFact = aCmd(3)
        Else
            sCustCountFact = "0"
        End If
        If UBound(aCmd) > 3 Then
            sRemark = aCmd(4)
        Else
            sRemark = sMemberNo
        End If
        iCustCount = Val(sCustCount) + ValFS(sCustCountFact)
        sServID = "LorraTix"
        ' A member number starting with "MPO" is used as ServID and user ID; any other caller is
        ' recorded as "LorraTix".
        If LeftFS(sMemberNo, 3) = "MPO" Then
            sServID = sMemberNo
        End If
        aTbls = Split(sTblName, "#")
        ooH = New ORDERH
        ooI = New ORDERI
        sLog = ""
        sOPTime = ""
        '先寫orderH 再 in loop event call
        vOrderTime = Format(Now, "HH:mm:ss")
        For i As Integer = 0 To aTbls.Length - 1
            If aTbls(i) = "" Then
                Continue For
            End If

            '開桌
            sSQL = "Select Status, AreaNo, TblNo  From tblinfo "
            sSQL = sSQL & " Where  TblName = " & QuotStr(aTbls(i), False)
            rs = mCnt.Execute(sSQL)
            If rs.EOF Then
                sErrMsg = _T("本桌號不存在", "") & ":" & aTbls(i)
                WriteLog(sErrMsg, msLogFile)
                sMsgOut = psAPID & psCmdType & "91000000" & sErrMsg
                Return sMsgOut
            Else
                Dim sAreaNo, sTblNo1 As String
                sStatus = rs.Fields(0).Value & ""
                sAreaNo = rs.Fields(1).Value & ""
                sTblNo1 = rs.Fields(2).Value & ""
                sSQL = "Select Rno , OrderPID ,TblSeq, CheckNo  From OrderH "
                sSQL = sSQL & " Where opdate is null "
                sSQL = sSQL & "   And BillTime = '' "
                sSQL = sSQL & "   And TblName = " & QuotStr(aTbls(i), False)
                sSQL = sSQL & " order by tblseq desc "
                Dim sXX As String
                rs = mCnt.Execute(sSQL)
                If Not rs.EOF Then
                    sErrMsg = _T("桌號已開桌:", "") & aTbls(i)
                    WriteLog(sErrMsg, msLogFile)
                    sMsgOut = psAPID & psCmdType & "92000000" & sErrMsg
                    Return sMsgOut
                End If

                If msSingleSEQ = "Y" Then
                    sXX = "OH"
                Else
                    If ValFS(sAreaNo) >= 90 Then
                        sXX = Format(ValFS(sAreaNo), "00") & "00"
                    Else
                        sXX = Format(ValFS(sAreaNo), "00") & Format(ValFS(sTblNo1), "00")
                    End If

                End If
                Do While True
                    If GetNextXXNo(sXX, sTmp, iTblSeq, sOPTime, mCnt) = False Then
                        sErrMsg = _T("自動編號程序錯誤:", "") & aTbls(i)
                        WriteLog(sErrMsg, msLogFile)
                        sMsgOut = psAPID & psCmdType & "93000000" & sErrMsg
                        Return sMsgOut
                    Else
                        sOrderPID = aTbls(i) & "-" & iTblSeq
                        sSQL = "Select OrderPID From OrderH "
                        sSQL = sSQL & " WHERE OPDate is NULL "
                        sSQL = sSQL & "   AND OrderPID = " & QuotStr(sOrderPID, False)
                        rs = mCnt.Execute(sSQL)
                        If Not rs.EOF Then
                            sLog = aTbls(i) & _T("自動編號重覆", "")
                            WriteLog(sLog & ":" & sOrderPID, msLogFile)
                        Else
                            Exit Do
                        End If

                    End If
                Loop
                With ooH
                    .AreaNo = sAreaNo
                    .BillTime = ""
                    .CheckNo = ""
                    .CustTotal = iCustCount
                    .OrderAmt = "0"
                    .OrderDate = sOrderTime
                    .OrderPID = sOrderPID
                    .POSID = gPOSID
                    ' Callers whose member number starts with "MPO" keep the remark on the header.
                    ' Other callers have it stored on the opening line instead.
                    If LeftFS(sMemberNo, 3) = "MPO" Then
                        .Remark = sRemark
                    Else
                        .Remark = ""
                    End If

                    .StoreID = gStoreID
                    .TblName = aTbls(i)
                    .TblNo = sTblNo1
                    .TblSeq = iTblSeq
                    .CustCount01 = ValFS(sCustCount)
                    .CustCount02 = ValFS(sCustCountFact)
                    .CustCount03 = "0"
                    .CustCount04 = "0"
                End With

                sSQL = "UPDATE TBLINFO SET SeqCount =  1 " & _
                       " WHERE TblName = " & QuotStr(aTbls(i), False) & _
                       "  and seqcount <= 0 "
                mCnt.Execute(sSQL, vRecAffected)
                If vRecAffected <> 1 Then
                    sLog = _T("更新桌次輪序失敗", "") & ": " & sOrderPID
                    WriteLog(sLog, msLogFile)
                    sSQL = "UPDATE TBLINFO SET SeqCount =  SeqCount + 1 " & _
                           " WHERE TblName = " & QuotStr(aTbls(i), False)
                    mCnt.Execute(sSQL, vRecAffected)
                End If

                With ooH
                    '20170119 訂西餐的幾號台 
                    'ex.服務台號 6*20 + 05 = 125
                    If msPassCodeCheck = "Y" Then

                        sClientURL = .TblNo & Right(sOrderTime, 2) & .AreaNo
                        iTmp = CDbl(ValFS(sClientURL)) * (Val(.TblSeq) + 2)
                        Dim Str As String = CStr(iTmp)
                        .ServID = Str
                    Else
                        .ServID = sServID
                    End If
                End With

                If ooH.AddNew(mCnt) = False Then
                    sErrMsg = _T("無法寫入點單主檔:", "") & sOrderPID
                    WriteLog(sErrMsg, msLogFile)
                    sMsgOut = psAPID & psCmdType & "94000000" & sErrMsg
                    Return sMsgOut
                Else
                    '20170412_進度:增加orderi開桌
                    With ooI
                        .Amt = 0
                        .AvailQty = ""
                        .CtrlFlag = ""
                        .DelMark = ""
                        .ItemCode = ""
                        .ItemName = _T("開桌", "")
                        .ItemRemark = ""
                        .ItemType = "-"
                        .OrderPID = ooH.OrderPID
                        .OrderDate = sOrderTime
                        .KPMark = ""
                        .KPort = ""
                        .KSMark = ""
                        .RefKPType = ""
                        .ListNo = "1"
                        .OPDate = ""
                        .OrderTime = vOrderTime
                        .OrderUserID = sServID
                        .POSID = gPOSID
                        .Price = "0"
                        .PriceCap = ""
                        .PriceType = "1"
                        .Qty = "1"
                        .RefCheckNo = ""
                        If LeftFS(sMemberNo, 3) = "MPO" Then
                            .Remark = ""
                        Else
                            .Remark = sRemark
                        End If
                        .ServType = ""
                        .StoreID = gStoreID
                        .TblName = ooH.TblName
                        .TblSeq = ooH.TblSeq
                        .TypeNo = "0"
                        .UserID = sServID
                    End With
                    ' A failed opening line is logged only; the notification is still raised and
                    ' the loop goes on.
                    If ooI.AddNew(mCnt) = False Then
                        sLog = "MsgOrderB_Add_OrderI fail:" & ooH.OrderPID & "-" & ooI.ItemName
                        sErrMsg = sLog
                        WriteLog(sErrMsg, msLogFile)
                    End If

                    ' Mid keeps the first five characters of the HH:mm:ss time, so the log records
                    ' hours and minutes.
                    WriteAPLog("MsgOPNTBL", "OPEN", ooH.TblName, Mid(vOrderTime, 1, 5), mCnt)


                    '20170412_進度:send nofity
                    sMsg = "OPNTBL" & ooH.TblName & "," & ooH.ServID
                    ' The notification joins the table name and ServID, so table A1 with ServID
                    ' 310025 gives "OPNTBLA1,310025".
                    RaiseEvent NotifyEvent(sMsg)
                End If
            End If
        Next
        ' Reached only when every table opened or its opening line failed, since every other
        ' failure returns earlier.
        sMsgOut = psAPID & psCmdType & "00000000"
        Return sMsgOut
PartExit:
        On Error Resume Next
        ' Runtime errors reply with "99" and a fixed error text prefixed to sErrMsg.
        sErrMsg = _T("處理錯誤", "") & sErrMsg
        sMsgOut = psAPID & psCmdType & "99000000" & sErrMsg
        MsgOPNTBL = sMsgOut
        Exit Function
eHandle:
        ErrorSave("MsgOPNTBL", "")
        WriteLog(psCmd, msLogFile)
        GoTo PartExit
        Resume Next
    End Function

    '查詢開桌明細 
    Private Function MsgQryOrder(ByVal psAPID As String, ByVal psCmdType As String, _
                               ByVal psCmdVer As String, ByVal psCmd As String) As String
        ' psCmd is the table name. The result is a JSON array of that table's order lines not yet
        ' tied to a check (empty refcheckno), in rno order. isS2 is a constant empty column in
        ' every row.
        On Error GoTo eHandle
        Dim oFC As FitsConnection
        Dim sTBLName As String
        Dim iRet As Integer
        Dim oRS As FitsRS
        Dim sErrMsg As String = ""
        Dim sSQL As String
        Dim sJson As String = ""
        Dim sMsg As String

        sTBLName = psCmd
        iRet = 0
        oFC = New FitsConnection(mCnt, "")
        sSQL = ""
        sSQL = "SELECT  itemname , itemtype ,pricecap , qty , amt , remark , '' as isS2 " & _
                       " FROM orderi  Where tblname = " & QuotStr(sTBLName, False) & _
                       "   and refcheckno = ''  Order By rno "
        ' The query runs through the shared moFC connection, and Rst2JsonStr turns the result into
        ' the reply text.
        oRS = moFC.Execute(sSQL, iRet)
        sJson = Rst2JsonStr(oRS)
        Return sJson
PartExit:
        On Error Resume Next
        ' Errors answer with an empty JSON array rather than a status prefix, so callers always
        ' receive the same shape.
        sJson = "[]"
        MsgQryOrder = sJson
        Exit Function
eHandle:
        ErrorSave("MsgQryOrder", "")
        WriteLog(psCmd, msLogFile)
        GoTo PartExit
        Resume Next
    End Function

    ''--第六點   代已開桌號出單
    Private Function MsgORDLST(ByVal psAPID As String, ByVal psCmdType As String, _
                    ByVal psCmdVer As String, ByVal psCmd As String) As String
        ' psCmd is the table name. The handler looks up the table's open, unbilled header and asks
        ' listeners to print its order list, replying with 91 when the table has no open order.
        On Error GoTo eHandle
        Dim sTBLNO As String
        Dim sMsgOut As String = ""
        Dim sErrMSG As String = ""
        Dim rs As ADODB.Recordset
        Dim sMsg As String
        Dim sSQL As String
        Dim sOrderPID As String
        sTBLNO = psCmd
        sSQL = "Select Rno , OrderPID ,TblSeq, CheckNo  From OrderH "
        sSQL = sSQL & " Where opdate is null "
        sSQL = sSQL & "   And BillTime = '' "
        sSQL = sSQL & "   And TblName = " & QuotStr(sTBLNO, False)
        sSQL = sSQL & " order by tblseq desc "
        rs = mCnt.Execute(sSQL)
        If rs.EOF Then
            sErrMSG = _T("空桌無法列印", "")
            WriteLog(sErrMSG & sSQL, msLogFile)
            sMsgOut = psAPID & psCmdType & "91000000" & sErrMSG
            Return sMsgOut
        End If
        ' The query sorts by tblseq descending, so when several open headers exist, the most
        ' recent sitting is printed.
        sOrderPID = rs.Fields("OrderPID").Value & ""
        ' The event text is "ORDER:" plus the OrderPID plus ",LIST", for example
        ' "ORDER:A1-7,LIST". The reply reports success once the event has been raised.
        sMsg = "ORDER" & ":" & sOrderPID & "," & "LIST"
        RaiseEvent NotifyEvent(sMsg)

        sMsgOut = psAPID & psCmdType & "00000000"
        Return sMsgOut
PartExit:
        On Error Resume Next
        ' After a runtime error sErrMSG is still empty, so the reply is just the "99" status.
        sMsgOut = psAPID & psCmdType & "99000000" & sErrMSG
        MsgORDLST = sMsgOut
        Exit Function
eHandle:
        ErrorSave("MsgORDLST", "")
        WriteLog(psCmd, msLogFile)
        GoTo PartExit
        Resume Next
    End Function

End Class
