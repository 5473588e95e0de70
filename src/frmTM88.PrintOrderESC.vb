Option Compare Text

Imports C1.Win.C1Command
Imports LorraTix.bmBase
Imports LorraTix.bmADODB

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    '---------------------
    ' O r d e r   P r i n t
    '---------------------
    Public Function PrintOrderESC(pvOrderPID As String, _
                               pvOrderTime As String, _
                               pvPrinter As String, _
                               Optional pvCopy As String = "", _
                               Optional pvOrderDate As String = "", _
                               Optional ByVal poFC As FitsConnection = Nothing) As Boolean
        ' Any runtime error jumps to ErrorHandler, which reports it through ErrorProc and
        ' continues at EndProc, so the printer is still closed and the function returns False.
        On Error GoTo ErrorHandler

        Dim mhPrinter As IntPtr = Nothing
        Dim vErr As String = ""
        Dim rs As FitsRS, sTmp As String, sVal As String
        Dim sXXCode As String = ""

        PrintOrderESC = False

        ' If the port cannot be opened, the failure is logged and nothing is printed; EndProc
        ' still calls EP_Close on the unopened handle.
        If Not EP_Open(pvPrinter, mhPrinter, 9600, 0) Then
            vErr = _T("PrintOrderESC無法連接出單機", "") & ":" & pvPrinter
            bmBase.WriteLog(vErr)
            GoTo EndProc
        End If

        Dim vOrderDate
        vOrderDate = ""
        ' An empty order date selects the open order, whose OPDate is still Null. A given date
        ' selects a closed order by its OrderDate instead. Every later query repeats this same
        ' choice.
        If Not pvOrderDate = "" Then vOrderDate = pvOrderDate

        Dim yOrderH As New ORDERH, sHeadRemark As String
        sVal = pvOrderPID
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERH"
        vSQL = vSQL & " Where OrderPID = " & QuotStr(sVal, False)
        If vOrderDate = "" Then
            vSQL = vSQL & "   AND OPDate Is Null"
        Else
            vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(vOrderDate)
        End If
        rs = goFC.Execute(vSQL, 0)
        ' A missing header is reported to the operator in a message box rather than only logged,
        ' and the function returns False.
        If rs.EOF Then
            vErr = _T("無法讀取點單資料", "")
            LorraTix.frmMsg.ShowMsg(vErr, "", False)
            GoTo EndProc
        End If
        yOrderH.AreaNo = rs.Item("AreaNo")
        yOrderH.CheckNo = rs.Item("CheckNo")
        yOrderH.CustTotal = rs.Item("CustTotal")
        yOrderH.OPDate = rs.Item("OPDate")
        yOrderH.OrderDate = rs.Item("OrderDate")
        yOrderH.OrderPID = rs.Item("OrderPID")
        yOrderH.TblName = rs.Item("TblName")
        yOrderH.TblNo = rs.Item("TblNo")
        yOrderH.TblSeq = rs.Item("TblSeq")
        yOrderH.UserID = rs.Item("UserID")

        ' Appending "" turns a Null remark into an empty string. A remark beginning with the
        ' table-count label and ":" marks a parent order. For that order the names of all child
        ' tables, whose Remark is "主:" plus this table name, are appended. For example, "桌數:3"
        ' with children A2 and A3 becomes "桌數:3 /A2 /A3".
        sHeadRemark = rs.Item("Remark") & ""
        If Mid(sHeadRemark, 1, 3) = _T("桌數", "") & ":" Then
            vSQL = "SELECT TblName, OrderPID, OrderAmt "
            vSQL = vSQL & " From OrderH "
            If vOrderDate = "" Then
                vSQL = vSQL & " WHERE OPDate is NULL "
            Else
                vSQL = vSQL & " WHERE OrderDate = " & bmBase.QuotDate(vOrderDate)
            End If
            vSQL = vSQL & "   AND Remark = " & QuotStr(_T("主:", "") & yOrderH.TblName, False)
            vSQL = vSQL & " order by areano , tblno "
            rs = goFC.Execute(vSQL, 0)
            While Not rs.EOF
                sHeadRemark = sHeadRemark & " /" & rs.Item("TblName")
                rs.MoveNext()
            End While
        End If


        Dim iSvcTime As Object, dTotalAmt As Decimal, dNSAmt As Decimal
        Dim sItemName As String, sItemType As String, sQty As String, sAmt As String, sCap As String
        Dim sRemark As String, sSvcType As String, dAmt As Decimal, dQty As Decimal
        Dim sSetRemark As String, sListNo As String, sLine As String
        Dim sRowRemark As String, sRowAmt As String, iRow As Integer
        Dim sOrderTime As String, sPrintOrderListAll As String

        Dim iListNo As Integer
        ' With mvChkOrderSort "Y", identical lines are grouped with summed Qty and Amt and ordered
        ' by type and item number. Otherwise the raw lines are read in entry order. Both queries
        ' drop names ending in "..". Both also keep only the pvOrderTime round unless list-all is
        ' on or no time is given.
        If mvChkOrderSort = "Y" Then
            fgTmp.Rows = 1
            vSQL = "Select i.OrderTime, i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
            vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
            vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
            vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID, False)
            If vOrderDate = "" Then
                vSQL = vSQL & "   AND i.OPDate Is Null"
            Else
                vSQL = vSQL & "   AND i.OrderDate = " & goFC.QuotDate(vOrderDate)
            End If
            vSQL = vSQL & "   AND not ( i.itemname like '%..' ) "
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
            Else
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime, False)
            End If
            vSQL = vSQL & " Group by i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
            vSQL = vSQL & " Order By i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
        Else
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OrderPID = " & QuotStr(pvOrderPID, False)
            If vOrderDate = "" Then
                vSQL = vSQL & "   AND OPDate Is Null"
            Else
                vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(vOrderDate)
            End If
            vSQL = vSQL & "   AND not ( itemname like '%..' )  "
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                vSQL = vSQL & "   ORDER BY FileDate, ListNo "
            Else
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime, False)
                vSQL = vSQL & "   ORDER BY ListNO"
            End If
        End If

        rs = goFC.Execute(vSQL, 0)
        ' With no lines to print, the function returns False before any printer command is sent.
        If rs.EOF Then
            GoTo EndProc
        End If

        ' ESC @ initialises the printer. The pause and DoEvents give the device time to settle
        ' before ESC a 0 sets left alignment.
        sTmp = ESC & "@"   ' Reset
        EP_Put(pvPrinter, mhPrinter, sTmp)
        Pause(0.5)
        DoEvents()
        sTmp = ESC & Chr(97) & vbNullChar
        EP_Put(pvPrinter, mhPrinter, sTmp)

        Dim sOrderUserID As String
        ' The staff ID is taken from the first result row, before the item loop moves the
        ' recordset on.
        sOrderUserID = CStr(rs.Item("OrderUserID") & "")

        ' A copy ("Y") skips numbering, so mvPrintSNo keeps the value left by the previous call
        ' for this form.
        If pvCopy <> "" Then
            If pvCopy = "Y" Then
                GoTo PayorderCopy
            End If
        End If
PrintNoSeq:
        Dim sWK As String, iSNo As Integer
        ' A reprint (no order time) or a dated order prints the reprint label. Only a live round
        ' with a time consumes a new number from GetNextXXNo.
        If pvOrderTime = "" Then '----補印時
            mvPrintSNo = _T("補印明細", "")
        Else
            If vOrderDate <> "" Then
                mvPrintSNo = _T("補印明細", "")
            Else
                If GetNextXXNo("O", gvNoByDate, iSNo, sWK, Nothing) = False Then
                    vErr = _T("點單編號錯誤", "") & ":" & gvNoByDate
                    WriteAPLog(App.EXEName, "GetNextXXNo", vErr)
                    ' A numbering failure is logged and the slip still prints, with number 0,
                    ' which formats as "0000".
                    iSNo = 0
                End If

                Select Case gvHideTimeMark
                    Case "Y"
                        ' Only the last two digits are kept. For example, iSNo 1234 gives "1234",
                        ' then Mid from position 3 gives "34", so the result is "ON34".
                        mvPrintSNo = "ON" & Mid(Format(iSNo, "0000"), 3, 2)
                    Case Else
                        mvPrintSNo = Format(iSNo, "0000")
                End Select
            End If
        End If

PayorderCopy:

        iSvcTime = 0

        sTmp = ESC & Chr(33) & 0  ' font 
        EP_Put(pvPrinter, mhPrinter, sTmp)

        ' FS ! with 12 (bits 4 and 8) sets double width and double height for double-byte
        ' characters, so the heading prints large.
        sTmp = FS & Chr(33) & Chr(12)  '      '10 1000 =往下一行有字,11=好一點>大一點真正
        EP_Put(pvPrinter, mhPrinter, sTmp)

        sTmp = ESC & Chr(97) & Chr(1)     ' Alignment middle
        EP_Put(pvPrinter, mhPrinter, sTmp)

        Dim sSvcType1 As String
        sSvcType1 = ""
        ' An order counts as take-out when its area number is 90 or more, when its table number is
        ' 0, or when the table name starts with a take-out word. Val of an empty area is 0.
        If Val(yOrderH.AreaNo) >= 90 Or yOrderH.TblNo = 0 Then
            sSvcType1 = _T("外帶", "")
        Else
            Select Case Mid(yOrderH.TblName, 1, 2)
                Case _T("外帶", ""), _T("外賣", ""), _T("外送", "")
                    sSvcType1 = _T("外帶", "")
            End Select
        End If

        If mvPrintTakeOutNo = "Y" Then
            ' The pickup number is TblSeq. It prints only for names starting with 外帶 or 外賣, not
            ' 外送.
            Select Case Mid(yOrderH.TblName, 1, 2)
                Case _T("外帶", ""), _T("外賣", "")
                    sTmp = "      " & _T("號碼", "") & ": " & yOrderH.TblSeq & ""
                    EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

            End Select
        End If

        ' msPrintNoSeqNo drops the sequence entirely. Otherwise a take-out order uses "*" instead
        ' of ">" after the label. For example, dine-in table A1 with seq 2 prints "點單> A1 - 2".
        ' gvHideTimeMark replaces the sequence with mvPrintSNo.
        If msPrintNoSeqNo = "Y" Then
            sTmp = _T("點單", "") & "> " & yOrderH.TblName
        Else
            If sSvcType1 = "" Then
                sTmp = _T("點單", "") & "> " & yOrderH.TblName & " - " & yOrderH.TblSeq
            Else
                sTmp = _T("點單", "") & "* " & yOrderH.TblName & " - " & yOrderH.TblSeq & ""
            End If

            If gvHideTimeMark = "Y" Then
                sTmp = _T("點單", "") & "> " & yOrderH.TblName & " " & mvPrintSNo
            End If

        End If

        ' The reprint tag goes in front of whichever heading was chosen, so a reprint is visible
        ' at the top of the slip.
        If pvOrderTime = "" Then '----補印時
            sTmp = "[" & _T("補印", "") & "]" & sTmp
        End If

        EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

        ' Both print modes are returned to normal size so the detail lines are not printed large.
        sTmp = ESC & Chr(33) & Chr(0)  ' Font 
        EP_Put(pvPrinter, mhPrinter, sTmp)
        sTmp = FS & Chr(33) & Chr(0)  ' Font 
        EP_Put(pvPrinter, mhPrinter, sTmp)

        EP_Put(pvPrinter, mhPrinter, vbNewLine)

        sTmp = ESC & Chr(97) & Chr(0)     ' Alignment Left
        EP_Put(pvPrinter, mhPrinter, sTmp)

        sTmp = ""
        EP_Put(pvPrinter, mhPrinter, sTmp)
        ' ESC SP sets the right-side character spacing to 1 before the fixed-width columns are
        ' printed.
        sTmp = ESC & Chr(32) & Chr(1)    '字符行間距
        EP_Put(pvPrinter, mhPrinter, sTmp)
        EP_SetSpace(pvPrinter, mhPrinter)

        If sHeadRemark <> "" Then '----子起單時,顯示母單資料
            sTmp = "    " & sHeadRemark
            EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
        End If

        sTmp = ""
        sTmp = sTmp & _T("人員", "") & ": " & FixLenLeft(sOrderUserID, 8)
        sTmp = sTmp & "  " & _T("客數", "") & ": " & FixLenLeft(CStr(yOrderH.CustTotal), 2)
        If mvPrintOrderNoTime = "Y" Then
        Else
            ' Only the first five characters of the time are printed. For example, "12:30:45"
            ' becomes "12:30".
            sTmp = sTmp & "   " & _T("時間", "") & ": " & Mid(pvOrderTime, 1, 5)
        End If
        EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

        sTmp = "---------------------------------------"
        EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

        ' The registry setting EscP_DH is read on every call. When it is "Y", item lines print
        ' double height (ESC ! 16 and FS ! 8) with line spacing set by ESC 3 to 70.
        sXXCode = GetSetting("AP7", "KP", "EscP_DH", "")
        If sXXCode = "Y" Then
            sTmp = ESC & Chr(33) & Chr(16)
            EP_Put(pvPrinter, mhPrinter, sTmp)

            sTmp = FS & Chr(33) & Chr(8)
            EP_Put(pvPrinter, mhPrinter, sTmp)

            sTmp = ESC & Chr(51) & Chr(70)
            EP_Put(pvPrinter, mhPrinter, sTmp)
        End If

        Dim iNSQty As Object, iTotalQty As Object

        dTotalAmt = 0 : iNSQty = 0 : iTotalQty = 0
        sOrderTime = ""
        ' A local copy of the list-all flag is cleared once the divider point is reached, so the
        ' divider prints at most once per slip.
        sPrintOrderListAll = msPrintOrderListAll
        dNSAmt = 0
        iListNo = 0
        While Not rs.EOF
            ' The grouped query has no ListNo column, so the lines are numbered by position
            ' instead.
            If mvChkOrderSort = "Y" Then
                iListNo = iListNo + 1
            Else
                iListNo = Val(rs.Item("ListNo") & "")
            End If

            sItemName = rs.Item("ItemName") & ""
            sItemType = rs.Item("ItemType") & ""
            dQty = Val(rs.Item("Qty") & "")
            dAmt = Val(rs.Item("Amt") & "")
            sCap = rs.Item("PriceCap") & ""
            sRemark = rs.Item("Remark") & ""
            sOrderTime = rs.Item("OrderTime") & ""
            sSvcType = rs.Item("ServType") & ""
            sSetRemark = Mid(CStr(rs.Item("Remark") & ""), 1, 2)

            ' A name ending in ")" marks a temporary item, and its two size captions are dropped.
            ' For example, with caption 小 the line prints the name alone.
            If Microsoft.VisualBasic.Right(sItemName, 1) = ")" Then  '臨時增加的品項
                Select Case sCap
                    Case _T("例", ""), _T("小", "")
                        sCap = ""
                End Select
            End If
            If sSetRemark = _T("外帶", "") Then
                sSvcType = _T("外帶", "")
            End If
            ' In list-all mode, the first line of the current round triggers a wavy divider
            ' between earlier rounds and this one. The divider prints only if earlier counted
            ' items exist.
            If sPrintOrderListAll = "Y" Then
                If sOrderTime = pvOrderTime Then
                    If iNSQty = 0 Then
                        sPrintOrderListAll = ""
                    Else
                        sTmp = " ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~ "
                        EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
                        sPrintOrderListAll = ""
                    End If
                End If
            End If

            ' Names ending in "-." are skipped completely: they are not printed, counted or
            ' totalled.
            If Strings.Right(sItemName, 2) = "-." Then   '----mark為外帶時
            Else
                If sItemName = "------" Then
                    sTmp = " ------------------------------"
                    EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
                Else
                    ' Set items (S1, SN) and other plain items count toward iNSQty and iTotalQty.
                    ' Set components (S2, SX) also count but are indented with " -". Add-on (A)
                    ' and remark (T) lines are bracketed and are not counted.
                    Select Case sItemType
                        Case "S1", "SN"
                            iNSQty = iNSQty + 1
                            iTotalQty = iTotalQty + dQty
                        Case "S2", "SX"
                            iNSQty = iNSQty + 1
                            sItemName = " -" & sItemName
                            iTotalQty = iTotalQty + dQty
                        Case "A1", "AN"   'add item
                            sItemName = " (" & sItemName & ")"
                        Case "T1", "TN"  'add remark
                            sItemName = " (" & sItemName & ")"
                        Case Else
                            iTotalQty = iTotalQty + dQty
                            iNSQty = iNSQty + 1
                    End Select
                    '20160804 add IA 餐具
                    Select Case sItemType
                        ' dNSAmt collects amounts that carry no service charge. That is these item
                        ' types, plus any take-out order or take-out line when mvTakeOutNS is "Y".
                        ' It is used only in the list-all service-charge formula.
                        Case "NS", "NI", "SN", "SX", "AN", "TN", "IA"
                            dNSAmt = dNSAmt + dAmt
                        Case Else
                            If mvTakeOutNS = "Y" Then
                                If Val(yOrderH.AreaNo) >= 90 Or yOrderH.TblNo = 0 Then
                                    dNSAmt = dNSAmt + dAmt
                                ElseIf sSvcType = _T("外帶", "") Then
                                    dNSAmt = dNSAmt + dAmt
                                End If
                            End If
                    End Select


                    sLine = " "
                    ' A surviving price caption follows the name as "-caption".
                    If sCap = "" Then
                        sLine = sLine & sItemName
                    Else
                        sLine = sLine & sItemName & "-" & sCap
                    End If

                    If mvChkOrderSort = "Y" Then
                        '一品項不拆單
                        If fgTmp.Rows = 1 Then    'First Row
                        Else
                            ' Each earlier row in fgTmp whose column 0 holds this name is printed
                            ' with its own quantity and remark. Its quantity and amount are taken
                            ' off this line's figures.
                            iRow = fgTmp.FindRow(sItemName, 1, 0)
                            Do While iRow >= 1
                                sListNo = fgTmp.Item(iRow, 0)
                                sQty = fgTmp.Item(iRow, 1)
                                sAmt = fgTmp.Item(iRow, 2)
                                sRowRemark = fgTmp.Item(iRow, 3)
                                sRowAmt = fgTmp.Item(iRow, 4)

                                dQty = dQty - Val(sQty)
                                dAmt = dAmt - Val(sAmt)

                                sListNo = sLine & "  x " & sQty

                                If LenB(sListNo) > 30 Then
                                    sTmp = FixLenLeft(sListNo, 30)
                                    If Not msPrintOrderNoAmt = "Y" Then
                                        sTmp = sTmp & " " & FixLenRight(sRowAmt, 7)
                                    End If
                                    EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
                                Else
                                    sTmp = FixLenLeft(sListNo, 30)
                                    If Not msPrintOrderNoAmt = "Y" Then
                                        sTmp = sTmp & " " & FixLenRight(sRowAmt, 7)
                                    End If
                                    EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
                                End If

                                sTmp = "  -> " & sRowRemark
                                EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

                                ' Clearing column 0 stops FindRow from matching the same row
                                ' again. Without this the loop would never end.
                                fgTmp.Item(iRow, 0) = ""
                                iRow = fgTmp.FindRow(sItemName, 1, 0)
                            Loop
                        End If
                    End If

                    ' The quantity printed is what remains after any rows printed from fgTmp. For
                    ' example, 5 ordered with 2 printed separately shows " x 3".
                    sLine = sLine & " x " & dQty

                    If LenB(sLine) > 30 Then
                        sTmp = FixLenLeft(sLine, 30)
                        If Not msPrintOrderNoAmt = "Y" Then
                            sTmp = sTmp & " " & FixLenRight(dAmt, 7)
                        End If
                        EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
                    Else
                        sTmp = FixLenLeft(sLine, 30)
                        If msPrintOrderNoAmt <> "Y" Then
                            sTmp = sTmp & " " & FixLenRight(dAmt, 7)
                        End If
                        EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
                    End If
                    If Not sRemark = "" Then
                        sTmp = "  -> " & sRemark
                        EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
                    End If

                    ' Only the amount left after subtracting rows printed from fgTmp goes into the
                    ' subtotal.
                    dTotalAmt = dTotalAmt + dAmt
                End If
            End If

            rs.MoveNext()
        End While

        sTmp = ESC & Chr(33) & Chr(0)  ' Font 
        EP_Put(pvPrinter, mhPrinter, sTmp)
        sTmp = FS & Chr(33) & Chr(0)  ' Font 
        EP_Put(pvPrinter, mhPrinter, sTmp)

        sTmp = "---------------------------------------"
        EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

        sTmp = "  [" & _T("共計", "") & iNSQty & _T("項", "") & "] "
        sTmp = FixLenLeft(sTmp, 22)
        dTotalAmt = TrimAmtFS(dTotalAmt)
        ' msPrintOrderTotal controls whether any money summary is printed. msPrintOrderSVC chooses
        ' between the detailed service breakdown and a bare subtotal.
        If msPrintOrderTotal = "Y" Then
            If msPrintOrderSVC = "Y" Then
                sTmp = "    " & _T("小計", "") & ": " & Format(dTotalAmt, gAmtFmt) & _T("元", "")
                EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)      '立即印

                If msPrintOrderListAll = "Y" Then
                    ' The service charge is rounded half up and taken on chargeable amounts only.
                    ' For example, total 1000, non-service 100 and rate 10 give 90 + 0.5, and Int
                    ' gives 90. A total of 1005 with nothing excluded gives 100.5 + 0.5, so the
                    ' charge is 101.
                    iSvcTime = Int(((dTotalAmt - dNSAmt) * Val(mvServiceRate) / 100) + 0.5)
                    sTmp = "  " & _T("服務費", "") & ": " & Format(iSvcTime, gAmtFmt) & _T("元", "")
                    EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

                    sTmp = ESC & Chr(33) & 0  ' Font 
                    EP_Put(pvPrinter, mhPrinter, sTmp)
                    sTmp = FS & Chr(33) & Chr(12)  ' Font Big 
                    EP_Put(pvPrinter, mhPrinter, sTmp)

                    sTmp = "    " & _T("合計", "") & ": " & Format(dTotalAmt + iSvcTime, gAmtFmt) & _T("元", "")
                    EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

                    sTmp = ESC & Chr(33) & Chr(0)  ' Font 
                    EP_Put(pvPrinter, mhPrinter, sTmp)
                    sTmp = FS & Chr(33) & Chr(0)  ' Font 
                    EP_Put(pvPrinter, mhPrinter, sTmp)


                Else
                    Dim iSpa As Integer
                    iSpa = 0
                    Dim iDeductAmt As Integer
                    iDeductAmt = 0
                    Dim vTotal As Object
                    ' Outside list-all mode, the printed spend, service charge and deduction are
                    ' whatever CalcOrderService leaves in these variables, which start at 0.
                    CalcOrderService(vOrderDate, yOrderH.OrderPID, _
                        yOrderH.AreaNo, yOrderH.TblNo, yOrderH.TblName, _
                        iSvcTime, iSpa, iDeductAmt)
                    sTmp = "  " & _T("總消費", "") & ": " & Format(iSpa, gAmtFmt) & _T("元", "")
                    EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

                    sTmp = "  " & _T("服務費", "") & ": " & Format(iSvcTime, gAmtFmt) & _T("元 ", "")
                    EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

                    ' The deduction line appears only when a deduction exists.
                    If iDeductAmt <> 0 Then
                        sTmp = "  " & _T("抵扣額", "") & ": " & Format(iDeductAmt, gAmtFmt) & _T("元 ", "")
                        EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
                    End If

                    sTmp = ESC & Chr(33) & 0  ' Font 
                    EP_Put(pvPrinter, mhPrinter, sTmp)
                    sTmp = FS & Chr(33) & Chr(12)  ' Font Big 
                    EP_Put(pvPrinter, mhPrinter, sTmp)

                    ' The deduction is added as it stands, so it lowers the grand total only when
                    ' it is negative.
                    vTotal = iSpa + iSvcTime + iDeductAmt
                    sTmp = "    " & _T("合計", "") & ": " & Format(vTotal, gAmtFmt) & _T("元", "")
                    EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

                    sTmp = ESC & Chr(33) & Chr(0)  ' Font 
                    EP_Put(pvPrinter, mhPrinter, sTmp)
                    sTmp = FS & Chr(33) & Chr(0)  ' Font 
                    EP_Put(pvPrinter, mhPrinter, sTmp)
                End If

            Else

                sTmp = ESC & Chr(33) & 0    ' Font
                EP_Put(pvPrinter, mhPrinter, sTmp)
                sTmp = FS & Chr(33) & Chr(12)   '12 doubleheight
                EP_Put(pvPrinter, mhPrinter, sTmp)

                ' Int rounds down to a whole number, for example 123.6 becomes 123, so the plain
                ' subtotal never shows a fraction.
                dTotalAmt = Int(dTotalAmt)

                ' The subtotal is right-aligned to 39 characters, the same width as the separator
                ' lines.
                sTmp = FixLenRight(_T("小計", "") & ":" & Format(dTotalAmt, gAmtFmt) & _T("元", ""), 39)
                EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

                sTmp = ESC & Chr(33) & Chr(0)    ' Font 
                EP_Put(pvPrinter, mhPrinter, sTmp)
                sTmp = FS & Chr(33) & Chr(0)
                EP_Put(pvPrinter, mhPrinter, sTmp)
            End If

        End If

        ' Every OrderRemark code's description is printed as a footer line, in Code order.
        vSQL = "Select * From xxCode Where CodeType = 'OrderRemark' Order By Code"
        rs = goFC.Execute(vSQL, 0)
        If Not rs.EOF Then
            While Not rs.EOF
                sTmp = "    " & rs.Item("Dscp") & ""
                EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
                rs.MoveNext()
            End While
        End If

        ' With mvChkLPTRemarkDW on, the slip remark prints enlarged and is followed by the
        ' business date gOPDate. Otherwise it prints at normal size after the order's own date.
        If mvChkLPTRemarkDW = "Y" Then
            sTmp = ESC & Chr(33) & Chr(12) ' Font 
            EP_Put(pvPrinter, mhPrinter, sTmp)
            sTmp = FS & Chr(33) & Chr(4)   ' Font 
            EP_Put(pvPrinter, mhPrinter, sTmp)
            EP_Put(pvPrinter, mhPrinter, vbNewLine)
            sTmp = "" & mvSlipRemark
            EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
            sTmp = "[" & gOPDate & "]"
            EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)

        Else
            EP_Put(pvPrinter, mhPrinter, vbNewLine)
            sTmp = "[" & yOrderH.OrderDate & "]" & mvSlipRemark
            EP_Put(pvPrinter, mhPrinter, sTmp & vbNewLine)
        End If

        ' GS V with 1 cuts the paper. DoEvents lets the write go out before the port is closed.
        sTmp = GS & "V" & Chr(1)           ' 切紙
        EP_Put(pvPrinter, mhPrinter, sTmp)
        DoEvents()

        ' Only a slip that reaches the cut returns True.
        PrintOrderESC = True
EndProc:
        ' Errors are ignored from here on, so closing the printer cannot re-enter the handler.
        ' EP_Close runs on every way out of the function.
        On Error Resume Next
        EP_Close(pvPrinter, mhPrinter)
        Exit Function
ErrorHandler:
        ErrorProc("PrintOrderESC")
        GoTo EndProc
        Resume Next
    End Function
End Class
