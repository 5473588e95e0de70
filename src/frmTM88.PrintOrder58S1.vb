' Prints an order slip for one order on the vsp print control. It reads the order header from
' ORDERH, adds the names of joined tables, and reads the order lines from ORDERI, either grouped
' or raw. It then lays out the header block, an item table, optional totals, the OrderRemark lines
' from xxCode and a footer. Every query uses poFC when it is given and goFC otherwise, and each
' query is built in the shared vSQL string. StartDoc opens the document before any layout call and
' EndDoc closes it. Option Compare Text makes the string comparisons here, such as the "Y" flags
' and item types, case-insensitive.
Option Compare Text

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

#Region "Print Order"

    ''' <summary>
    ''' An empty pvOrderDate selects orders whose OPDate is null, and a date selects that OrderDate.
    ''' An empty pvOrderTime means a reprint of all lines, and pvCopy "Y" prints no order number.
    ''' The result starts as False and becomes True only after EndDoc.
    ''' </summary>
    Public Function PrintOrder58S1(ByVal pvOrderPID As String, ByVal pvOrderTime As String, ByVal pvPrinter As String, Optional ByVal pvCopy As String = "", Optional ByVal pvOrderDate As String = "", Optional ByVal poFC As FitsConnection = Nothing) As Object
        On Error GoTo EH 'poFC 只有接單機有用
        ' Label passed to ErrorSave in the handler at EH.
        Const THIS_FUNCTION_NAME As String = "frmTM88_PrintOrder58S1"
        '
        PrintOrder58S1 = False
        '
        Dim loRS As FitsRS, lvMsg As String = "", lvTableMsg As String, lvPrintMsg As String = "", loOrderH As ORDERH
        Dim lvOrderTotalAmt As Decimal, lvItemName As String, lvItemType As String
        Dim lvPrice As Object, lvAmt As Decimal, lvPriceCap As String, lvRemark As String, lvOrderTable As String
        Dim lvQty As Decimal, lvArrivedDate As String
        Dim lvRS As FitsRS
        Dim lvCustName As String, lvCustID As String
        Dim lvSerSubTotal As Object, lvSerVice As Decimal
        Dim lvBKOrderNoByDate As Integer
        Dim lvOPDate As String, lvOPDate2 As String
        Dim lvMenuItemName As String
        Dim lvPrintFree As Object
        Dim lvPrintFreeItemCnt As Integer
        Dim tmpChk As Decimal
        Dim lvSubAmt As Decimal, lvNoServAmt As Integer
        Dim lvDelMark As String, lvOrderTime As String, lvServType As String
        '
        lvDelMark = "" : lvOPDate = ""
        ' lvOPDate drives the date filter of every order query below: OPDate Is Null when it is
        ' empty, otherwise OrderDate equal to the quoted date.
        If pvOrderDate <> "" Then lvOPDate = pvOrderDate
        ' The device is set before StartDoc so the document is sent to the requested printer.
        lvOPDate2 = pvPrinter
        vsp.Device = lvOPDate2
        '
        loOrderH = New ORDERH
        '
        vSQL = " SELECT *"
        vSQL += " From ORDERH"
        If lvOPDate = "" Then
            vSQL += " Where OPDate Is Null"
        Else
            vSQL += " Where OrderDate = " & goFC.QuotDate(lvOPDate)
        End If
        vSQL += "   AND OrderPID = " & QuotStr(pvOrderPID, False)
        If poFC Is Nothing Then
            loRS = goFC.Execute(vSQL, 0)
        Else
            loRS = poFC.Execute(vSQL, 0)
        End If
        ' With no header row the function writes a log line and returns False, and nothing is
        ' printed.
        If loRS.EOF Then
            lvMsg = _T("PrintOrder58S1無法讀取點單資料", "")
            WriteLog(lvMsg)
            Exit Function
        End If
        loOrderH.AreaNo = loRS("AreaNo")
        loOrderH.CheckNo = loRS("CheckNo")
        loOrderH.CustTotal = loRS("CustTotal")
        ' Concatenating "" turns a null OPDate into an empty string; the other header fields are
        ' assigned without this guard.
        loOrderH.Item("OPDate") = loRS("OPDate") & ""
        '
        '以下為salse orderdate
        '
        loOrderH.OrderDate = loRS("OrderDate")
        loOrderH.OrderPID = loRS("OrderPID")
        loOrderH.TblName = loRS("TblName")
        loOrderH.TblNo = loRS("TblNo")
        loOrderH.TblSeq = loRS("TblSeq")
        loOrderH.UserID = loRS("UserID")
        loOrderH.ServID = loRS("ServID") & ""

        ' FileDate is printed later as the seating time, formatted HH:mm.
        lvArrivedDate = loRS("FileDate")

        '
        lvRemark = loRS("Remark") & ""
        ' A remark that starts with "桌數:" (three characters with the colon) marks a combined-table
        ' order. The query finds orders whose Remark is "主:" plus this table name and appends
        ' their names, so "桌數:3" can become "桌數:3 /A2 /A3". loRS is reused here, after the header
        ' fields have already been copied.
        If Mid(lvRemark, 1, 3) = _T("桌數", "") & ":" Then
            vSQL = "SELECT TblName, OrderPID, OrderAmt "
            vSQL += " From OrderH "
            If lvOPDate = "" Then
                vSQL += " Where OPDate Is Null"
            Else
                vSQL += " Where OrderDate = " & goFC.QuotDate(lvOPDate)
            End If
            vSQL += "   AND Remark = " & QuotStr(_T("主", "") & ":" & loOrderH.TblName, False)
            vSQL += " order by areano , tblno "
            If poFC Is Nothing Then
                loRS = goFC.Execute(vSQL, 0)
            Else
                loRS = poFC.Execute(vSQL, 0)
            End If
            Do While Not loRS.EOF
                lvRemark = lvRemark & " /" & loRS("TblName")
                loRS.MoveNext()
            Loop
        End If
        '
        If mvChkOrderSort = "Y" Then
            vSQL = "Select i.OrderTime, i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
            vSQL += " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
            vSQL += " From ORDERI i Left Join MenuItem mi "
            vSQL += "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID, False)
            If lvOPDate = "" Then
                vSQL += "   AND i.OPDate Is Null"
            Else
                vSQL = vSQL & "   AND i.OrderDate = " & goFC.QuotDate(lvOPDate)
            End If
            ' Items whose name ends in ".." are excluded in both branches.
            vSQL += "   AND not ( i.itemname like '%..' ) "
            ' The empty Then branch means no OrderTime filter when listing everything or
            ' reprinting.
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
            Else
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime, False)
            End If
            '
            vSQL += " Group by i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
            vSQL += " Order By i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
        Else
            vSQL = " SELECT *"
            vSQL += " From ORDERI"
            vSQL = vSQL & " Where OrderPID = " & QuotStr(pvOrderPID, False)
            If lvOPDate = "" Then
                vSQL += "   AND OPDate Is Null"
            Else
                vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(lvOPDate)
            End If
            vSQL += "   AND not ( itemname like '%..' )  "
            ' Listing all orders lines by FileDate, then ListNo; a single order round orders by
            ' ListNo only.
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                vSQL += "   ORDER BY FileDate, ListNo "
            Else
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime, False)
                vSQL += "   ORDER BY ListNO"
            End If
        End If
        If poFC Is Nothing Then
            loRS = goFC.Execute(vSQL, 0)
        Else
            loRS = poFC.Execute(vSQL, 0)
        End If
        ' With no lines the function returns False before StartDoc, so no empty slip is produced.
        If loRS.EOF Then Exit Function
        '
        lvOrderTable = "" '有傳入為補印
        ' The staff ID printed in the header comes from the first line's OrderUserID.
        lvCustID = loRS("OrderUserID") & ""
        '
        If pvOrderTime = "" Then
            lvOrderTable = pvOrderPID & " " & _T("補印明細", "")
        Else
            If pvCopy <> "" AndAlso pvCopy = "Y" Then
            Else
                If poFC Is Nothing Then
                    If goFC.GetNextXXNo("O", gvNoByDate, lvBKOrderNoByDate, lvPrintMsg) = False Then
                        lvMsg = _T("點單自動跳號錯誤", "") & ":" & gvNoByDate
                        WriteAPLog(App.EXEName, "GetNextXXNo", lvMsg)
                        lvBKOrderNoByDate = 0
                    End If
                Else
                    If poFC.GetNextXXNo("O", gvNoByDate, lvBKOrderNoByDate, lvPrintMsg) = False Then
                        lvMsg = _T("點單自動跳號錯誤", "") & ":" & gvNoByDate
                        WriteAPLog(App.EXEName, "GetNextXXNo", lvMsg)
                        lvBKOrderNoByDate = 0
                    End If
                End If
                ' With gvHideTimeMark "Y", only the last two digits of the four-digit number are
                ' printed after "O", so 123 gives "0123" and then "O23". Otherwise "0123" is
                ' printed in full.
                Select Case gvHideTimeMark
                    Case "Y"
                        lvOrderTable = _T("點單號", "") & " - O" & Mid(Format(lvBKOrderNoByDate, "0000"), 3, 2)
                    Case Else
                        lvOrderTable = _T("點單號", "") & " - " & Format(lvBKOrderNoByDate, "0000")
                End Select
            End If
        End If

        ' All layout from here to EndDoc goes into one document. The first line starts at
        ' mvTopMarginOrder when it is set, otherwise at mvYLT + 100.
        With vsp
            .StartDoc()
            .TableSep = "#;"
            .TextAlign = 6
            If mvTopMarginOrder > 0 Then  '正式出單
                .CurrentY = mvTopMarginOrder
            Else
                .CurrentY = mvYLT + 100
            End If
            .CurrentX = mvXLT + 150
            .FontName = "Tahoma"
            .FontSize = 14
            .FontBold = True
            If msPrintNoSeqNo = "Y" Then
                .CtlText = _T("桌名", "") & ": " & loOrderH.TblName & vbCrLf
            Else
                .CtlText = _T("桌次", "") & ": " & pvOrderPID & vbCrLf
            End If
            .LineSpacing = 110      '110% of Default
            .SpaceBefore = 50

            If mvPrintOrderEnterTime = "Y" Then
                .FontSize = 10
                .CurrentY += 30
                .CtlText = "[" & _T("入座時間", "") & ":" & Format(lvArrivedDate, "HH:mm") & "]" & vbCrLf
            End If

            ' For the delivery table "外送+", the remark is used as the customer number. When no
            ' customer matches, an empty name is printed.
            If loOrderH.TblName = _T("外送", "") & "+" Then
                lvCustName = ""
                vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                vSQL += " Where CustNo = " & QuotStr(lvRemark, False)
                If poFC Is Nothing Then
                    lvRS = goFC.Execute(vSQL, 0)
                Else
                    lvRS = poFC.Execute(vSQL, 0)
                End If
                If Not lvRS.EOF Then
                    lvCustName = lvRS("CustName") & ""
                End If
                .FontSize = 10
                .CurrentY += 30
                vsp.Paragraph = _T("客戶", "") & ": " & lvCustName
            End If
            '
            If lvRemark <> "" Then
                .FontSize = 10
                .CurrentY += 30
                lvPrintFree = "  " & lvRemark
                .Paragraph = lvPrintFree
            End If
            .FontSize = 10
            .CurrentY += 90
            '
            If pvOrderTime = "" Then
                lvOrderTime = "  -  "
            Else
                lvOrderTime = Mid(pvOrderTime, 1, 5)
            End If
            '
            If msPrintNoSeqNo = "Y" Then    '新制 TM88 2010-02-11
                If mvPrintOrderNoTime = "Y" Then
                    .CtlText = " " & _T("客數", "") & ": " & loOrderH.CustTotal & "   " & _T("人員", "") & ":" & FixLenLeft(lvCustID, 6) & vbCrLf
                Else
                    If ValFS(loOrderH.CustTotal) > 0 Then
                        .CtlText = "  " & _T("客數", "") & ": " & loOrderH.CustTotal & vbCrLf
                    End If
                    .CtlText = _T("點單時間", "") & ":" & lvOrderTime & "   " & _T("人員", "") & ":" & FixLenLeft(lvCustID, 6) & vbCrLf
                End If
            Else
                If mvPrintOrderNoCustID = "Y" Then
                    .CtlText = lvOrderTable & "      " & _T("時間", "") & ":" & lvOrderTime & vbCrLf
                Else
                    ' This text has no vbCrLf, so the guest count or the line break that follows
                    ' lands on the same line as the order number.
                    .CtlText = lvOrderTable & ""
                    If ValFS(loOrderH.CustTotal) > 0 Then
                        .CtlText = "     " & _T("客數", "") & ":" & loOrderH.CustTotal & vbCrLf
                    Else
                        .CtlText = vbCrLf
                    End If
                    If mvPrintOrderNoTime = "Y" Then
                        .CtlText = _T("人員:", "") & " " & FixLenLeft(lvCustID, 6) & vbCrLf
                    Else
                        .CtlText = _T("點單:", "") & " " & lvOrderTime & "   " & _T("人員:", "") & FixLenLeft(lvCustID, 6) & vbCrLf
                    End If
                End If
            End If
            '
            .CurrentY = .CurrentY + 50
            '
            .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
            .FontBold = False
            .TableBorder = 0
            '
            If msPrintOrderNoAmt = "Y" Then
                lvTableMsg = "<1990#>675"
                lvPrintMsg = "      " & _T("品名", "") & "#" & _T("數量", "") & ";"
            ElseIf mvPrintOrderAddBox = "Y" Then
                .LineSpacing = 120
                lvTableMsg = "<1760#^525#^450"
                lvPrintMsg = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("確認", "") & ";"
            Else
                lvTableMsg = "<1610#^490#>660"
                lvPrintMsg = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("金額", "") & ";"
            End If
            '
            .AddTable(lvTableMsg, "", lvPrintMsg)
            .FontBold = False
            .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
            .CurrentY = .CurrentY + 20
        End With
        '

        lvSerSubTotal = 0   '總消費額
        lvOrderTotalAmt = 0 '總品項數
        lvPrintFreeItemCnt = 0
        vsp.TextAlign = 6
        vsp.FontSize = 10 : vsp.FontBold = False
        '
        If msPrintOrderNoAmt = "Y" Then
            lvTableMsg = "1990#>675"
        ElseIf mvPrintOrderAddBox = "Y" Then
            lvTableMsg = "<1760#^525#^450"
        Else
            lvTableMsg = "<1610#^490#>660"
        End If
        '
        lvOrderTime = "" : lvMenuItemName = ""
        ' lvMenuItemName is reused as a one-shot flag that starts as msPrintOrderListAll. While it
        ' is "Y", the first row whose OrderTime equals pvOrderTime draws a double line that
        ' separates earlier rounds from this one. No line is drawn if that row is the first
        ' counted item.
        lvMenuItemName = msPrintOrderListAll  '全部顯示
        lvNoServAmt = 0
        '
        Do While Not loRS.EOF
            lvItemName = loRS("ItemName") & ""
            lvItemType = loRS("ItemType") & ""
            '
            lvQty = Val(loRS("Qty") & "")
            lvPrice = Val(loRS("Price") & "")
            lvAmt = Val(loRS("Amt") & "")
            lvPriceCap = loRS("PriceCap") & ""
            lvRemark = loRS("Remark") & ""
            If mvChkOrderSort = "Y" Then
                lvDelMark = ""
            Else
                lvDelMark = loRS("DelMark") & ""
            End If
            lvOrderTime = loRS("OrderTime") & ""
            lvServType = loRS("ServType") & ""
            '
            If Microsoft.VisualBasic.Right(lvItemName, 1) = ")" Then
                Select Case lvPriceCap
                    Case _T("例", ""), _T("小", "")
                        lvPriceCap = ""
                End Select
            Else
                If lvPriceCap = _T("時價", "") Then
                    lvPriceCap = ""
                End If
            End If
            ' A name ending in "-." skips the row entirely: it is not counted, totalled or
            ' printed. The length check prevents Mid from being called with a start of 0, which
            ' raises an error for one-character names.
            If lvItemName.Length > 1 Then
                If Mid(lvItemName, lvItemName.Length - 1, 2) = "-." Then GoTo ExitLoop
            End If
            ' A "------" row only prints a separator rule; it adds no count and no amount.
            If lvItemName = "------" Then
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, 2800, vsp.CurrentY)
                vsp.CurrentY = vsp.CurrentY + 200
            Else
                ' Rows with a negative price, such as discounts, are not counted as items, but
                ' their Amt still goes into the subtotal.
                If lvPrice >= 0 Then
                    lvOrderTotalAmt = lvOrderTotalAmt + 1
                End If
                '
                If lvOrderTotalAmt > 1 Then
                    If mvPrintOrderAddLine = "Y" Then '加線
                        vsp.CurrentY = vsp.CurrentY + 100
                        vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, 2800, vsp.CurrentY)
                        vsp.CurrentY = vsp.CurrentY + 200
                    End If
                End If
                ' S2 and SX items get a "〜" prefix. If the prefixed name is shorter than 7
                ' characters, the remark is folded into brackets and cleared so it does not print
                ' again below. A and T types are shown in parentheses.
                Select Case lvItemType
                    Case "S1", "SN"
                    Case "S2", "SX"
                        lvItemName = "〜" & lvItemName
                        If lvRemark <> "" And Len(lvItemName) < 7 Then
                            lvItemName = lvItemName & "[" & lvRemark & "]"
                            lvRemark = ""

                        End If
                        lvPrintFreeItemCnt = lvPrintFreeItemCnt + lvQty
                    Case "A1", "AN"
                        lvItemName = " (" & lvItemName & ")"
                        lvPrintFreeItemCnt = lvPrintFreeItemCnt + lvQty
                    Case "T1", "TN"
                        lvItemName = " (" & lvItemName & ")"
                    Case Else
                        lvPrintFreeItemCnt = lvPrintFreeItemCnt + lvQty
                End Select
                '
                Select Case lvItemType
                    ' These item types never count toward service. With mvTakeOutNS "Y", every
                    ' amount is also excluded for areas 90 and above, for table 0, and for
                    ' take-out lines. lvNoServAmt is an Integer, so each addition rounds the
                    ' running sum.
                    Case "NS", "NI", "SN", "SX", "AN", "TN"
                        lvNoServAmt = lvNoServAmt + lvAmt
                    Case Else
                        If mvTakeOutNS = "Y" Then
                            If Val(loOrderH.AreaNo) >= 90 Or loOrderH.TblNo = 0 Then '自售機,外送時
                                lvNoServAmt = lvNoServAmt + lvAmt
                            ElseIf lvServType = _T("外帶", "") Then
                                lvNoServAmt = lvNoServAmt + lvAmt
                            End If
                        End If
                End Select

                '
                If msPrintOrderNoAmt = "Y" Then
                    lvPrintMsg = lvItemName
                    If lvPriceCap <> "" Then lvPrintMsg = lvPrintMsg & "-" & lvPriceCap
                    If lvAmt = 0 And UCase(lvDelMark) = "F" Then
                        lvPrintMsg = lvPrintMsg & "[" & _T("招待", "") & "]"
                    End If
                    lvPrintMsg = lvPrintMsg & "#" & lvQty & ";"
                ElseIf mvPrintOrderAddBox = "Y" Then
                    lvPrintMsg = ""
                    If lvPriceCap = "" Then
                        lvPrintMsg = lvPrintMsg & lvItemName & "#"
                    Else
                        lvPrintMsg = lvPrintMsg & lvItemName & "-" & lvPriceCap & "#"
                    End If
                    lvPrintMsg = lvPrintMsg & lvQty & "#[ ];"
                Else
                    lvPrintMsg = ""
                    If lvPriceCap = "" Then
                        lvPrintMsg = lvPrintMsg & lvItemName & "#"
                    Else
                        lvPrintMsg = lvPrintMsg & lvItemName & "-" & lvPriceCap & "#"
                    End If
                    lvPrintMsg = lvPrintMsg & lvQty & "#"
                    If lvAmt = 0 And UCase(lvDelMark) = "F" Then
                        lvPrintMsg = lvPrintMsg & _T("招待", "") & ";"
                    Else
                        lvPrintMsg = lvPrintMsg & lvAmt & ";"
                    End If
                End If

                '
                If lvMenuItemName = "Y" Then
                    If lvOrderTime = pvOrderTime Then
                        If lvOrderTotalAmt = 1 Then
                            lvMenuItemName = ""
                        Else
                            vsp.DrawLine(mvXLT, vsp.CurrentY, 2800, vsp.CurrentY)
                            vsp.CurrentY = vsp.CurrentY + 30
                            vsp.DrawLine(mvXLT, vsp.CurrentY, 2800, vsp.CurrentY)
                            vsp.CurrentY = vsp.CurrentY + 100
                            lvMenuItemName = ""
                        End If
                    End If
                End If
                '
                vsp.AddTable(lvTableMsg, "", lvPrintMsg)
                ' A remark gets its own full-width row. It is printed without the " -> " prefix
                ' when rules are on or when it is longer than 12 characters.
                If lvRemark <> "" Then
                    If mvPrintOrderAddLine = "Y" Or Len(lvRemark) > 12 Then
                        vsp.AddTable("<3680;", "", "" & lvRemark & ";")
                    Else
                        vsp.AddTable("<3680;", "", " -> " & lvRemark & ";")
                    End If
                End If
                ' The subtotal takes every row that reaches this point, including rows with a
                ' negative price.
                lvSerSubTotal = lvSerSubTotal + lvAmt
            End If
ExitLoop:
            loRS.MoveNext()
        Loop

        vsp.DrawLine(mvXLT, vsp.CurrentY, 2800, vsp.CurrentY)
        vsp.FontSize = 10 : vsp.FontBold = False
        vsp.CurrentY = vsp.CurrentY + 50
        ' Prints the count of items with a non-negative price, not the total quantity.
        vsp.Paragraph = " <" & _T("共", "") & lvOrderTotalAmt & _T("項", "") & ">"

        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 12 : vsp.FontBold = True : vsp.TableBorder = 0
        vsp.TextAlign = 6
        ' Totals print only with msPrintOrderTotal "Y". With listing-all, service is computed from
        ' the printed lines, and Int(x + 0.5) rounds half up. For example, subtotal 1005 with
        ' nothing excluded and rate 10 gives 100.5 + 0.5, so Int returns 101 and the grand total
        ' is 1106.
        If msPrintOrderTotal = "Y" Then
            lvTableMsg = ">1350#<1200;"
            lvPrintMsg = _T("小計", "") & ":" & "#" & FormatFS(lvSerSubTotal, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(lvTableMsg, "", lvPrintMsg)
            If msPrintOrderSVC = "Y" Then
                If msPrintOrderListAll = "Y" Then
                    lvSerVice = Int(((lvSerSubTotal - lvNoServAmt) * Val(mvServiceRate) / 100) + (1 / 2))
                    lvPrintMsg = _T("服務費", "") & ":" & "#" & FormatFS(lvSerVice, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(lvTableMsg, "", lvPrintMsg)
                    lvOrderTotalAmt = lvSerSubTotal + lvSerVice
                    lvPrintMsg = _T("合計", "") & ":" & "#" & FormatFS(lvOrderTotalAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(lvTableMsg, "", lvPrintMsg)
                Else
                    ' Otherwise the subtotal, service and deduction printed are read back from
                    ' lvSubAmt, lvSerVice and lvOrderTotalAmt after CalcOrderService. The service
                    ' line needs mvCalcService "Y", and the deduction line needs a non-zero
                    ' amount, but the grand total always adds all three.
                    lvOrderTotalAmt = 0
                    Call CalcOrderService(lvOPDate, loOrderH.OrderPID, loOrderH.AreaNo, loOrderH.TblNo, loOrderH.TblName, lvSerVice, lvSubAmt, lvOrderTotalAmt)
                    lvPrintMsg = _T("總消費", "") & ":" & "#" & FormatFS(lvSubAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(lvTableMsg, "", lvPrintMsg)
                    If mvCalcService = "Y" Then
                        lvPrintMsg = _T("服務費", "") & ":" & "#" & FormatFS(lvSerVice, gAmtFmt) & _T("元", "") & ";"
                        vsp.AddTable(lvTableMsg, "", lvPrintMsg)
                    End If
                    If lvOrderTotalAmt <> 0 Then
                        lvPrintMsg = _T("抵扣額", "") & ":" & "#" & FormatFS(lvOrderTotalAmt, gAmtFmt) & _T("元", "") & ";" 'amt by depos
                        vsp.AddTable(lvTableMsg, "", lvPrintMsg)
                    End If
                    tmpChk = lvSubAmt + lvSerVice + lvOrderTotalAmt
                    lvPrintMsg = _T("總金額", "") & ":" & "#" & FormatFS(tmpChk, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(lvTableMsg, "", lvPrintMsg)
                End If
            End If
        End If

        ' Each OrderRemark code row prints as a footer line, in Code order.
        vSQL = "Select * From xxCode Where CodeType = 'OrderRemark' Order By Code"
        If poFC Is Nothing Then
            loRS = goFC.Execute(vSQL, 0)
        Else
            loRS = poFC.Execute(vSQL, 0)
        End If
        If Not loRS.EOF Then
            vsp.FontSize = 12 : vsp.FontBold = False
            vsp.CurrentY = vsp.CurrentY + 50
            Do While Not loRS.EOF
                vsp.Paragraph = "   " & loRS("Dscp") & ""
                loRS.MoveNext()
            Loop
        End If
        '
        If msPrintOrderTableAgain = "Y" Then
            vsp.CurrentY = vsp.CurrentY + 50
            vsp.Paragraph = " [" & _T("桌次", "") & ":" & pvOrderPID & "]"
        End If
        '
        '
        vsp.FontBold = True : vsp.TextAlign = 6
        vsp.FontSize = 10
        vsp.CurrentY = vsp.CurrentY + 100
        vsp.CurrentX = mvXLT + 50
        ' The footer prints mvSlipRemark and then gOPDate in brackets. EndDoc closes the document,
        ' and only then is True returned.
        vsp.CtlText = mvSlipRemark & vbCrLf

        vsp.FontBold = False
        vsp.CtlText = "[" & gOPDate & "] " & vbCrLf
        vsp.EndDoc()
        PrintOrder58S1 = True
        On Error Resume Next
        Exit Function
' ErrorSave records the error, and Resume Next continues at the statement after the one that
' failed. Printing therefore goes on, and the function can still end with True.
EH:
        ErrorSave(THIS_FUNCTION_NAME, "")
        Resume Next
    End Function

#End Region

End Class
