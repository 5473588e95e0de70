' Prints one order's slip on a 58 mm ESC/POS receipt printer and returns True only when item lines
' were sent and the paper was cut. PrintOrder58mm opens the printer port, then reads the ORDERH
' header. Without a slip date it matches only rows whose OPDate is null; with one it matches rows
' on OrderDate. It then reads the ORDERI lines, either grouped or one row each, and streams
' ESC/POS commands and text in order: header block, item lines, code-table remarks, slip remark
' and cut. It reads form-level flags and the shared vSQL and mvPrintSNo, and it closes the port at
' ExitH on every path.
Option Compare Text

Imports ADODB
Imports CalraLia

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    Public Function PrintOrder58mm(ByVal pvOrderPID As String, ByVal pvOrderTime As String, ByVal pvPrinter As String, Optional ByVal pvCopy As String = "", Optional ByVal pvOrderDate As String = "", Optional ByVal poFC As FitsConnection = Nothing) As Boolean
        On Error GoTo errH
        Dim ioEP As IntPtr
        Dim loRs As FitsRS
        Dim lsMsg As String = ""
        Dim asPrt As String = "", liSNo As Integer
        Dim lcUserID As Object

        Dim lsRemark As Object
        Dim lsEscP As String

        PrintOrder58mm = False
        ' If the port cannot be opened, the failure is only logged and nothing is shown on screen.
        ' The function still passes through ExitH and returns False.
        If Not EP_Open(pvPrinter, ioEP, 9600, 0) Then
            lsMsg = _T("無法連接出單機", "") & ":" & pvPrinter
            WriteLog(lsMsg)
            GoTo ExitH
        End If
        Dim lvSlipDate As Object
        lvSlipDate = ""
        ' lvSlipDate sets the date filter in all three order queries: empty means OPDate Is Null,
        ' otherwise an OrderDate match.
        If pvOrderDate <> "" Then lvSlipDate = pvOrderDate

        Dim lrOrderPID As Object
        Dim rsH As New ORDERH
        lrOrderPID = pvOrderPID
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERH"
        vSQL = vSQL & " Where OrderPID = " & QuotStr(lrOrderPID, False)
        If lvSlipDate = "" Then
            vSQL = vSQL & "   AND OPDate Is Null"
        Else
            vSQL = vSQL & "   AND OrderDate = " & QuotDate(lvSlipDate)
        End If
        loRs = FitsDB.goFC.Execute(vSQL, 0)
        ' A missing header shows a message and skips all printing, so the result stays False.
        If loRs.EOF Then
            lsMsg = _T("無法讀取點單資料", "")
            frmMsg.ShowMsg(lsMsg, "", False)
        Else
            rsH.AreaNo = loRs("AreaNo")
            rsH.CheckNo = loRs("CheckNo")
            rsH.CustTotal = loRs("CustTotal")
            rsH.OPDate = loRs("OPDate")
            rsH.OrderDate = loRs("OrderDate")
            rsH.OrderPID = loRs("OrderPID")
            rsH.TblName = loRs("TblName")
            rsH.TblNo = loRs("TblNo")
            rsH.TblSeq = loRs("TblSeq")
            rsH.UserID = loRs("UserID")

            lsRemark = loRs("Remark") & ""

            ' Mid$(…, 1, 3) compares the first three characters with a two-character label plus
            ' ":". Only remarks carrying that prefix pull in the linked tables.
            If Mid$(lsRemark, 1, 3) = _T("桌數", "") & ":" Then
                vSQL = "SELECT TblName, OrderPID, OrderAmt "
                vSQL = vSQL & " From OrderH "
                If lvSlipDate = "" Then
                    vSQL = vSQL & " WHERE OPDate is NULL "
                Else
                    vSQL = vSQL & " WHERE OrderDate = " & QuotDate(lvSlipDate)
                End If
                ' Linked tables are the rows whose Remark is the other label followed by this
                ' table's name. Each is appended as " /TblName" in area and table order. For
                ' example, remark R with linked tables B1 and B2 becomes "R /B1 /B2".
                vSQL = vSQL & "   AND Remark = " & QuotStr(_T("主:", "") & rsH.TblName, False)
                vSQL = vSQL & " order by areano , tblno "
                loRs = FitsDB.goFC.Execute(vSQL, 0)
                Do While Not loRs.EOF
                    lsRemark = lsRemark & " /" & loRs("TblName")
                    loRs.MoveNext()
                Loop
            End If

            'Print Items
            Dim asItemName As Object
            Dim bsItemType As Object
            Dim asQty As Object
            Dim lcAmt As Object
            Dim asItemM As Object
            Dim asTotMenu As Object
            Dim asTotAmt As Object
            Dim lnTotItem As Object
            Dim asServType As Object
            Dim asPrCap As Object
            Dim lsPrintOrderListAll As Object
            Dim asRemark As Object
            Dim lcItemNo As Object
            Dim lcListNo As Object
            Dim bcListN As Object
            Dim lvTakeOutNo As Object
            Dim lnFdRow As Object
            Dim lsItem As Object
            Dim lnSQty As Object
            Dim lnSAMT As Object
            Dim lsSRemark As Object
            Dim lcSAmt As Object

            ' In sort mode, identical lines are merged into one row with summed Qty and Amt.
            ' MenuItem supplies ItemNo for ordering, and the helper grid fgTmp is cut back to its
            ' single header row.
            If mvChkOrderSort = "Y" Then

                fgTmp.Rows = 1

                vSQL = "Select i.OrderTime, i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
                vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
                vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID, False)
                If lvSlipDate = "" Then
                    vSQL = vSQL & "   AND i.OPDate Is Null"
                Else
                    vSQL = vSQL & "   AND i.OrderDate = " & FitsDB.goFC.QuotDate(lvSlipDate)
                End If
                ' Item names ending in ".." are never fetched in either mode.
                vSQL = vSQL & "   AND not ( i.itemname like '%..' ) "
                ' All rounds of the order are printed when the list-all flag is "Y" or no order
                ' time is given. Otherwise only lines of the round equal to pvOrderTime are
                ' printed.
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
                If lvSlipDate = "" Then
                    vSQL = vSQL & "   AND OPDate Is Null"
                Else
                    vSQL = vSQL & "   AND OrderDate = " & FitsDB.goFC.QuotDate(lvSlipDate)
                End If
                vSQL = vSQL & "   AND not ( itemname like '%..' )  "
                If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                    vSQL = vSQL & "   ORDER BY FileDate, ListNo "
                Else
                    vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime, False)
                    vSQL = vSQL & "   ORDER BY ListNO"
                End If

            End If

            loRs = FitsDB.goFC.Execute(vSQL, 0)
            ' With no item rows the function exits False before any ESC/POS command is sent. The
            ' port is still closed at ExitH.
            If loRs.EOF Then GoTo ExitH
            '沒有*單時, 不要出單
            lsEscP = ESC + "@" 'Initialize
            Call EP_Put(pvPrinter, ioEP, lsEscP)
            ' After the reset, the code waits half a second and lets pending window messages run
            ' before sending more commands.
            Call Pause(0.5)
            Call DoEvents()

            'Printer Initialize
            lsEscP = ESC + "a" + Chr(0)
            Call EP_Put(pvPrinter, ioEP, lsEscP)

            ' The user shown in the header is taken from the first item row, because the header
            ' record's UserID is not used for printing.
            lcUserID = loRs("OrderUserID") & ""

            Dim lnTotAmt As Object
            'print ordercode&seqno
            If pvCopy <> "" Then
                ' For a copy ("Y"), no number is drawn and mvPrintSNo keeps whatever value it
                ' already holds.
                If pvCopy = "Y" Then GoTo GoNewCode
            End If
            ' A missing order time or an explicit slip date marks the slip as a reprint, and no
            ' new number is drawn.
            If pvOrderTime = "" Then
                mvPrintSNo = _T("補印明細", "")
            ElseIf lvSlipDate <> "" Then
                mvPrintSNo = _T("補印明細", "")
            Else
                ' If GetNextXXNo fails, the error is logged and number 0 is used, which prints as
                ' "0000".
                If Not GetNextXXNo("O", gvNoByDate, liSNo, asPrt, Nothing) Then
                    lsMsg = _T("點單編號錯誤", "") & ":" & gvNoByDate
                    WriteAPLog(App.EXEName, "GetNextXXNo", lsMsg)
                    liSNo = 0
                End If

                ' Worked example: with liSNo = 37, Format gives "0037". The hide-time mark keeps
                ' characters 3–4, giving "ON37"; otherwise the full "0037" is used. A five-digit
                ' 12345 would give "ON34".
                Select Case gvHideTimeMark
                    Case "Y"
                        mvPrintSNo = "ON" & Mid(Format(liSNo, "0000"), 3, 2)
                    Case Else
                        mvPrintSNo = Format(liSNo, "0000")
                End Select
            End If
GoNewCode:

            lnTotAmt = 0

            lsEscP = ESC + "!" + Chr(48)  'double width and height
            Call EP_Put(pvPrinter, ioEP, lsEscP)
            lsEscP = FS + "!" + Chr(12)  'double width and height
            Call EP_Put(pvPrinter, ioEP, lsEscP)
            'Print Table Name1
            lsEscP = ESC + "a" + Chr(0)     'Left
            Call EP_Put(pvPrinter, ioEP, lsEscP)
            lvTakeOutNo = ""


            If Val(rsH.AreaNo) >= 90 Or rsH.TblNo = 0 Then
                lvTakeOutNo = _T("外帶", "")
            Else
                Select Case Mid$(rsH.TblName, 1, 2)
                    Case _T("外帶", ""), _T("外賣", ""), _T("外送", "")
                        lvTakeOutNo = _T("外帶", "")
                End Select
            End If
            ' The seq-number line is printed only for names starting with the first two labels,
            ' not the third.
            If mvPrintTakeOutNo = "Y" Then
                Select Case Mid$(rsH.TblName, 1, 2)
                    Case _T("外帶", ""), _T("外賣", "")
                        lsEscP = "      " & _T("號碼", "") & ": " & rsH.TblSeq & ""
                        EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
                End Select
            End If
            ' Example with TblName "A5", TblSeq 2 and number "ON37": the default is ">A5-2" and
            ' the hide-time mark gives "> A5 ON37". The no-seq flag gives "> A5" whatever the mark
            ' is.
            If msPrintNoSeqNo = "Y" Then
                lsEscP = _T("點單", "") & "> " & rsH.TblName
            Else
                lsEscP = _T("點單", "") & ">" & rsH.TblName & "-" & rsH.TblSeq & ""
                If gvHideTimeMark = "Y" Then
                    lsEscP = _T("點單", "") & "> " & rsH.TblName & " " & mvPrintSNo
                End If
            End If
            ' A reprint without an order time gets the bracketed label as a prefix on the same
            ' enlarged line.
            If pvOrderTime = "" Then lsEscP = "[" & _T("補印", "") & "]" & lsEscP
            Call EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)

            'Cancel Double Width & High
            lsEscP = ESC + "!" + Chr(0)
            Call EP_Put(pvPrinter, ioEP, lsEscP)
            lsEscP = FS + "!" + Chr(0)
            Call EP_Put(pvPrinter, ioEP, lsEscP)

            EP_Put(pvPrinter, ioEP, vbCrLf)

            'Print Table Name
            lsEscP = ESC + "a" + Chr(0)     'Left
            Call EP_Put(pvPrinter, ioEP, lsEscP)

            If lsRemark <> "" Then
                lsEscP = "    " & lsRemark
                Call EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
            End If

            ' With no form user set, the slip shows the POS id and the business date plus the
            ' current clock time. Otherwise it shows the user and the customer count, and then,
            ' unless suppressed, the first five characters of the order time, so "12:34:56" prints
            ' as "12:34".
            If mvUserID = "" Then
                lsEscP = _T("機台", "") & ": " & gPOSID
                EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
                lsEscP = _T("印單", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
                EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
            Else
                lsEscP = _T("人員", "") & ": " & FixLenLeft(lcUserID, 8)
                lsEscP = lsEscP & "  " & _T("客數", "") & ": " & FixLenLeft(rsH.CustTotal, 2)
                If mvPrintOrderNoTime = "Y" Then
                Else
                    lsEscP = lsEscP & vbCrLf & _T("時間", "") & ": " & Mid(pvOrderTime, 1, 5)
                End If
                EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
            End If
            lsEscP = "------------------------------" '30
            EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)

            ' The registry setting AP7/KP/EscP_DH = "Y" prints all item lines in double height
            ' with wider line spacing until the reset after the loop.
            asPrt = GetSetting("AP7", "KP", "EscP_DH", "")
            If asPrt = "Y" Then
                'Print Double Height
                lsEscP = ESC + "!" + Chr(16)
                Call EP_Put(pvPrinter, ioEP, lsEscP)
                lsEscP = FS + "!" + Chr(8)    'Double Height
                Call EP_Put(pvPrinter, ioEP, lsEscP)
                lsEscP = ESC + "3" + Chr(70)
                Call EP_Put(pvPrinter, ioEP, lsEscP)
            End If

            Dim lnTotLine As Object
            lnTotLine = 0
            lnTotItem = 0
            asTotAmt = 0
            bcListN = ""
            ' A local copy of the list-all flag is used, so clearing it after the divider does not
            ' change msPrintOrderListAll.
            lsPrintOrderListAll = msPrintOrderListAll
            asTotMenu = 0
            lcListNo = 0
            While Not loRs.EOF
                ' Grouped rows carry no ListNo column, so sort mode numbers rows with a running
                ' counter instead.
                If mvChkOrderSort = "Y" Then
                    lcListNo = lcListNo + 1
                Else
                    lcListNo = Val(loRs("ListNo") & "")
                End If

                asItemName = loRs("ItemName") & ""
                bsItemType = loRs("ItemType") & ""
                asQty = Val(loRs("Qty") & "")
                lcAmt = Val(loRs("Amt") & "")
                asPrCap = loRs("PriceCap") & ""
                asRemark = loRs("Remark") & ""
                bcListN = loRs("OrderTime") & ""
                asServType = loRs("ServType") & ""
                asItemM = Mid(loRs("Remark") & "", 1, 2)
                ' When the name already ends with ")", a PriceCap equal to either of these two
                ' labels is dropped, so it is not appended as "-cap".
                If Microsoft.VisualBasic.Right(asItemName, 1) = ")" Then
                    Select Case asPrCap
                        Case _T("例", ""), _T("小", "")
                            asPrCap = ""
                    End Select
                End If
                ' A line whose remark starts with the take-out label is treated as take-out even
                ' if its ServType says otherwise.
                If asItemM = _T("外帶", "") Then
                    asServType = _T("外帶", "")
                End If

                ' When printing every round, the first row of the current round gets a tilde
                ' divider between earlier rounds and this one, printed at most once. It is left
                ' out when no item was counted before it.
                If lsPrintOrderListAll = "Y" Then
                    If bcListN = pvOrderTime Then
                        If lnTotItem = 0 Then
                            lsPrintOrderListAll = ""
                        Else
                            lsEscP = " ~~~~~~~~~~~~~~~~~~~~~~~~~~~~ "
                            EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
                            lsPrintOrderListAll = ""
                        End If
                    End If
                End If
                ' Names ending in "-." print nothing and are not counted, but the row still
                ' advances. A name of exactly "------" prints the 30-dash rule.
                If Microsoft.VisualBasic.Right(asItemName, 2) = "-." Then '去掉[.] 20040819
                ElseIf asItemName = "------" Then
                    lsEscP = "------------------------------" '30
                    EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
                Else
                    ' S2/SX lines are indented with " -". A1/AN and T1/TN lines are wrapped in
                    ' parentheses and not counted in lnTotItem, which is the count the divider
                    ' check above relies on.
                    Select Case bsItemType
                        Case "S1", "SN"
                            lnTotItem = lnTotItem + 1
                            asTotAmt = asTotAmt + asQty
                        Case "S2", "SX"
                            lnTotItem = lnTotItem + 1
                            asItemName = " -" & asItemName
                            asTotAmt = asTotAmt + asQty
                        Case "A1", "AN"
                            asItemName = " (" & asItemName & ")"
                        Case "T1", "TN"
                            asItemName = " (" & asItemName & ")"
                        Case Else
                            asTotAmt = asTotAmt + asQty
                            lnTotItem = lnTotItem + 1
                    End Select
                    ' Item types in the first list always add their amount to asTotMenu. Other
                    ' types add it only when mvTakeOutNS is "Y" and either the whole order is
                    ' take-out (area ≥ 90 or table 0) or the line itself is take-out.
                    Select Case bsItemType
                        Case "NS", "NI", "SN", "SX", "AN", "TN", "IA"
                            asTotMenu = asTotMenu + lcAmt
                        Case Else
                            If mvTakeOutNS = "Y" Then
                                If Val(rsH.AreaNo) >= 90 Or rsH.TblNo = 0 Then
                                    asTotMenu = asTotMenu + lcAmt
                                Else
                                    If asServType = _T("外帶", "") Then
                                        asTotMenu = asTotMenu + lcAmt
                                    End If
                                End If
                            End If
                    End Select
                    lcItemNo = " "
                    If asPrCap = "" Then
                        lcItemNo = lcItemNo & asItemName
                    Else
                        lcItemNo = lcItemNo & asItemName & "-" & asPrCap
                    End If

                    If mvChkOrderSort = "Y" Then
                        ' While the grid holds only its header row, the split lookup is skipped
                        ' and the item goes straight to the main line.
                        If fgTmp.Rows = 1 Then GoTo Skip_Sku
                        lnFdRow = fgTmp.FindRow(asItemName, 1, 0)   'Find FlexGrid Row
                        ' Each grid row matching the item prints as its own line with its
                        ' quantity, amount and remark, and its quantity and amount are taken off
                        ' the item's totals. Column 0 is then blanked so the next FindRow does not
                        ' return it again. Example: Qty 3 with one grid row of qty 1 prints "x 1",
                        ' then "x 2".
                        Do While lnFdRow >= 1
                            lsItem = fgTmp(lnFdRow, 0)
                            lnSQty = fgTmp(lnFdRow, 1)
                            lnSAMT = fgTmp(lnFdRow, 2)
                            lsSRemark = fgTmp(lnFdRow, 3)
                            lcSAmt = fgTmp(lnFdRow, 4)

                            asQty = asQty - lnSQty
                            lcAmt = lcAmt - lnSAMT
                            lsItem = lcItemNo & "  x " & lnSQty
                            If LenB(lsItem) > 30 Then
                                lsEscP = FixLenLeft(lsItem, 30)
                                If msPrintOrderNoAmt <> "Y" Then lsEscP = lsEscP & " " & FixLenRight(lcSAmt, 7)
                                EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
                            Else
                                lsEscP = FixLenLeft(lsItem, 30)
                                If msPrintOrderNoAmt <> "Y" Then lsEscP = lsEscP & " " & FixLenRight(lcSAmt, 7)
                                EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
                            End If

                            lsEscP = "  -> " & lsSRemark
                            EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)

                            fgTmp(lnFdRow, 0) = ""  'Deleted, don't Print
                            lnFdRow = fgTmp.FindRow(asItemName, 1, 0)   'Find FlexGrid Row
                        Loop
                    End If
Skip_Sku:
                    ' FixLenLeft(…, 24) plus a space plus FixLenRight(…, 5) adds up to the 30
                    ' columns of the dashed rule. When msPrintOrderNoAmt is "Y", only the item
                    ' field is printed.
                    lcItemNo = lcItemNo & " x " & asQty
                    If LenB(lcItemNo) > 24 Then
                        lsEscP = FixLenLeft(lcItemNo, 24)
                        If msPrintOrderNoAmt <> "Y" Then lsEscP = lsEscP & " " & FixLenRight(lcAmt, 5)
                        EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
                    Else
                        lsEscP = FixLenLeft(lcItemNo, 24)
                        If msPrintOrderNoAmt <> "Y" Then lsEscP = lsEscP & " " & FixLenRight(lcAmt, 5)
                        EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
                    End If
                    If asRemark <> "" Then
                        lsEscP = "  -> " & asRemark
                        EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
                    End If
                    lnTotLine = lnTotLine + lcAmt
                End If

                loRs.MoveNext()
            End While
            'ESC/P closing
            'Cancel Double Width & High and Black
            lsEscP = ESC + "!" + Chr(0)
            Call EP_Put(pvPrinter, ioEP, lsEscP)
            lsEscP = FS + "!" + Chr(0)
            Call EP_Put(pvPrinter, ioEP, lsEscP)

            lsEscP = "------------------------------" '30
            EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)

            lsEscP = "  [" & _T("共計", "") & lnTotItem & _T("項", "") & "] "
            lsEscP = FixLenLeft(lsEscP, 22)
            lnTotLine = TrimAmtFS(lnTotLine)

            ' Every OrderRemark code row is printed as an indented line, in Code order, on every
            ' slip.
            vSQL = "Select * From xxCode Where CodeType = 'OrderRemark' Order By Code"
            loRs = FitsDB.goFC.Execute(vSQL, 0)
            If Not loRs.EOF Then
                Do While Not loRs.EOF
                    lsEscP = "    " & loRs("Dscp") & ""
                    EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
                    loRs.MoveNext()
                Loop

            End If
            ' With mvChkLPTRemarkDW set, the print mode is switched before the slip remark, which
            ' is followed by the business date gOPDate. Otherwise the order date comes first, then
            ' the slip remark, in normal mode.
            If mvChkLPTRemarkDW = "Y" Then
                lsEscP = ESC + "!" + Chr(12)
                Call EP_Put(pvPrinter, ioEP, lsEscP)
                lsEscP = FS + "!" + Chr(4)
                Call EP_Put(pvPrinter, ioEP, lsEscP)
                EP_Put(pvPrinter, ioEP, vbCrLf)

                lsEscP = "" & mvSlipRemark
                EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
                lsEscP = "[" & gOPDate & "]"
                EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
            Else
                EP_Put(pvPrinter, ioEP, vbCrLf)

                lsEscP = "[" & rsH.OrderDate & "]"
                lsEscP = lsEscP & vbCrLf & "" & mvSlipRemark
                EP_Put(pvPrinter, ioEP, lsEscP & vbCrLf)
            End If


            'Cancel Double Width & High and Black
            lsEscP = ESC + "!" + Chr(0)
            Call EP_Put(pvPrinter, ioEP, lsEscP)
            lsEscP = FS + "!" + Chr(0)
            Call EP_Put(pvPrinter, ioEP, lsEscP)

            'Cut Paper
            lsEscP = GS + "V" + Chr(1)
            Call EP_Put(pvPrinter, ioEP, lsEscP)
            Call DoEvents()

            ' This is the only place the result becomes True, so it requires both the header and
            ' at least one item row.
            PrintOrder58mm = True
        End If
' On Error Resume Next makes the close run even after an error, and any failure while closing is
' ignored.
ExitH:
        On Error Resume Next
        Call EP_Close(pvPrinter, ioEP)
        Exit Function
' Errors are passed to ErrorProc under this function's name, and the function then leaves through
' ExitH with False, unless the error came after the True assignment.
errH:
        Call ErrorProc("PrintOrder58mm")
        GoTo ExitH
        Resume Next
    End Function

End Class
