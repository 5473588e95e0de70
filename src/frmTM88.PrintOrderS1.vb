' Prints an order slip for one order on the printer resolved from the argument or the registry. It
' either hands the job to one of three other print routines chosen by two registry flags, or
' builds the slip itself on the vsp document. The slip reads the order header from ORDERH, the
' item rows from ORDERI, then cust and xxCode data for the extra lines. Each query runs on poFC
' when one is passed and on goFC otherwise. lsStage is updated as the work proceeds so the error
' handler can log how far it got. The handler then resumes at the next statement.
Option Compare Text

Imports ADODB
Imports VSPrinter8Lib

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' An empty pvOrderTime prints every round as a reprint and skips allocating a slip number, and
    ''' pvCopy "Y" also skips the number. An empty pvOrderDate selects open orders (OPDate Is Null);
    ''' any other value filters on OrderDate instead. The result is the return value of the routine
    ''' it delegates to, or the flag set here.
    ''' </summary>
    Public Function PrintOrderS1(ByVal pvOrderPID As String, ByVal pvOrderTime As String, ByVal pvPrinter As String, Optional ByVal pvCopy As String = "", Optional ByVal pvOrderDate As String = "", Optional ByVal poFC As FitsConnection = Nothing)
        ' 20150324
        ' 提供 BN1.5K 使用
        On Error GoTo ErrHand
        ' Starts as False so every early Exit Function reports that nothing was printed.
        PrintOrderS1 = False
        Dim vRS As FitsRS
        Dim vTD As FitsRS
        Dim vOrderTime As String
        Dim lsMsg As String = ""
        Dim vTmp1 As String, vTmp2 As String
        Dim msSerno As String = ""
        Dim orderH As ORDERH
        Dim vOrderAmt As Decimal
        Dim mvDelMark As String
        Dim msOrderSerno As Integer
        Dim vServQty As Decimal, vItemName As String, vItemType As String, vTypeNo As String, vTtlQty As Decimal
        Dim viPrice As Decimal, viAmt As Decimal, vPriceCap As String
        Dim vFirstOrder As Boolean
        Dim vServType As String
        Dim vTotalAmt As Decimal
        Dim vServiceAmt As Decimal
        Dim vSunItem As Integer
        Dim vTS As String
        Dim u As String

        Dim vOID As String
        Dim vOAmt As Decimal

        vServiceAmt = 0  ' 20151014
        Dim vGuestTS As String = ""
        Dim vCustName As String = ""
        Dim vOPDate As String = ""
        If pvOrderDate <> "" Then
            vOPDate = pvOrderDate
        End If
        ' Appended to the ErrorSave tag, so a failure logs as, for example,
        ' "frmTM88_PrintOrderS1.07".
        Dim lsStage As String = ".00"
        Dim vPrinter As String = pvPrinter
        ' An empty argument falls back to the OrderPrinter value stored under the AP7/KP registry
        ' keys.
        If vPrinter = "" Then
            vPrinter = GetSetting("AP7", "KP", "OrderPrinter", "")
        End If
        ' An unknown printer is only logged, with no message box, and the function returns False.
        If IsPrinterInstalled(vPrinter) = False Then
            lsMsg = _T("PrintOrder印表機錯誤", "") & ":" & vPrinter
            bmBase.WriteLog(lsMsg)
            Exit Function
        End If

        Dim lsPrintOrder58mm As String = ""
        Dim lsPrintOrderESC As String = ""
        lsPrintOrder58mm = GetSetting("AP7", "KP", "PrintOrder58mm", "")
        lsPrintOrderESC = GetSetting("AP7", "KP", "PrintOrderESC", "")
        ' Routing: 58mm and ESC both "Y" goes to PrintOrder58mm, 58mm alone goes to
        ' PrintOrder58S1, and ESC alone goes to PrintOrderESC. Any other combination falls through
        ' to the vsp layout below. A delegated result is returned unchanged.
        If lsPrintOrder58mm = "Y" Then
            lsStage = ".00a"
            If lsPrintOrderESC = "Y" Then
                lsStage = ".00b"
                PrintOrderS1 = PrintOrder58mm(pvOrderPID, pvOrderTime, vPrinter, pvCopy, pvOrderDate, poFC)
            Else
                lsStage = ".00c"
                PrintOrderS1 = PrintOrder58S1(pvOrderPID, pvOrderTime, vPrinter, pvCopy, pvOrderDate, poFC)
            End If
            Exit Function
        Else
            If lsPrintOrderESC = "Y" Then
                lsStage = ".00d"
                PrintOrderS1 = PrintOrderESC(pvOrderPID, pvOrderTime, vPrinter, pvCopy, pvOrderDate, poFC)
                Exit Function
            End If
        End If

        lsStage = ".01"
        ' The device has to be set before StartDoc so the document is built for this printer.
        vsp.Device = vPrinter

        lsStage = ".02"
        orderH = New ORDERH()
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERH"
        ' The same open-order or date filter is repeated in every ORDERH and ORDERI query so that
        ' header and items match.
        If vOPDate = "" Then
            vSQL = vSQL & " Where OPDate Is Null"
        Else
            vSQL = vSQL & " Where OrderDate = " & goFC.QuotDate(vOPDate)
        End If
        vSQL = vSQL & "   AND OrderPID = " & QuotStr(pvOrderPID, False)
        ' The passed connection takes priority over the global one, and the same choice is made
        ' for every query below.
        If (poFC Is Nothing) Then
            vTD = goFC.Execute(vSQL, 0)
        Else
            vTD = poFC.Execute(vSQL, 0)
        End If

        ' A missing header is shown to the user and returns False before any document is started.
        If vTD.EOF Then
            lsMsg = _T("無法讀取點單資料", "")
            frmMsg.ShowMsg(lsMsg, "", False)
            Exit Function
        End If

        lsStage = ".03"
        orderH.AreaNo = vTD.Item("AreaNo")
        orderH.CheckNo = vTD.Item("CheckNo")
        orderH.CustTotal = vTD.Item("CustTotal")
        ' Concatenating "" turns a Null column into an empty string, so these fields never hold
        ' DBNull.
        orderH.OPDate = vTD.Item("OPDate") & ""
        orderH.OrderDate = vTD.Item("OrderDate")
        orderH.OrderPID = vTD.Item("OrderPID")
        orderH.TblName = vTD.Item("TblName")
        orderH.TblNo = vTD.Item("TblNo")
        orderH.TblSeq = vTD.Item("TblSeq")
        orderH.UserID = vTD.Item("UserID")
        orderH.ServID = vTD.Item("ServID") & ""
        orderH.Remark = vTD.Item("Remark") & ""

        ' FileDate is the timestamp printed later as the seating time.
        vGuestTS = vTD.Item("FileDate")
        vTmp2 = vTD.Item("Remark") & ""
        ' A remark starting with the table-count label marks a joined table. The names of the
        ' tables whose Remark is the main label plus this table's name are appended, giving, for
        ' example, "桌數:3 /A2 /A3" in area and table order.
        If Mid(vTmp2, 1, 3) = _T("桌數", "") & ":" Then
            vSQL = "SELECT TblName, OrderPID, OrderAmt "
            vSQL = vSQL & " From OrderH "
            If vOPDate = "" Then
                vSQL = vSQL & " Where OPDate Is Null"
            Else
                vSQL = vSQL & " Where OrderDate = " & goFC.QuotDate(vOPDate)
            End If
            vSQL = vSQL & "   AND Remark = " & QuotStr(_T("主", "") & ":" & orderH.TblName, False)
            vSQL = vSQL & " order by areano , tblno "
            If (poFC Is Nothing) Then
                vTD = goFC.Execute(vSQL, 0)
            Else
                vTD = poFC.Execute(vSQL, 0)
            End If
            lsStage = ".04"
            Do While Not vTD.EOF
                lsStage = ".05"
                vTmp2 = vTmp2 & " " & "/" & vTD.Item("TblName")
                vTD.MoveNext()
            Loop
        End If

        lsStage = ".06"
        ' With sorting on, identical lines are grouped and their Qty and Amt summed, and
        ' MenuItem.ItemNo supplies the menu order. The grouped rows carry no DelMark column, which
        ' is why the loop blanks it in this mode.
        If mvChkOrderSort = "Y" Then
            vSQL = "Select i.OrderTime, i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
            vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
            vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
            vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID, False)
            If vOPDate = "" Then
                vSQL = vSQL & "   AND i.OPDate Is Null"
            Else
                vSQL = vSQL & "   AND i.OrderDate = " & goFC.QuotDate(vOPDate)
            End If
            ' Rows whose item name ends in ".." are never printed.
            vSQL = vSQL & "   AND not ( i.itemname like '%..' ) "
            ' The empty branch means every round of the order is listed when list-all is on or no
            ' order time was given.
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
            Else
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime, False)
            End If
            vSQL = vSQL & " Group by i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
            vSQL = vSQL & " Order By i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
        Else
            ' ListNo 20150107 mark
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OrderPID = " & QuotStr(pvOrderPID, False)
            If vOPDate = "" Then
                vSQL = vSQL & "   AND OPDate Is Null"
            Else
                vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(vOPDate)
            End If
            vSQL = vSQL & "   AND not ( itemname like '%..' )  "
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                ' Across rounds, rows are ordered by FileDate and then ListNo. Within a single
                ' round, ListNo alone decides the order.
                vSQL = vSQL & "   ORDER BY FileDate, ListNo "
            Else
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime, False)
                vSQL = vSQL & "   ORDER BY ListNO"
            End If
        End If
        If (poFC Is Nothing) Then
            vTD = goFC.Execute(vSQL, 0)
        Else
            vTD = poFC.Execute(vSQL, 0)
        End If
        lsStage = ".07"
        ' With no item rows the function jumps to ExitSub1 before StartDoc, so nothing is printed
        ' and False is returned.
        If vTD.EOF = True Then
            GoTo ExitSub1
        End If

        lsMsg = ""
        ' The user of the first row is printed as the staff member for the whole slip.
        Dim vuID As String = vTD.Item("OrderUserID") & ""
        ' lsMsg becomes the header text: a reprint label for full reprints, or a slip number for a
        ' new round.
        If pvOrderTime = "" Then
            lsMsg = pvOrderPID & " " & _T("補印明細", "")
        Else
            lsStage = ".08"
            If pvCopy <> "" AndAlso pvCopy = "Y" Then
            Else
                ' 計算點單號
                If poFC Is Nothing Then
                    ' GetNextXXNo supplies the next "O" number into msOrderSerno. On failure the
                    ' error is logged and 0 is printed as the number.
                    If goFC.GetNextXXNo("O", gvNoByDate, msOrderSerno, msSerno) = False Then
                        lsMsg = _T("點單自動跳號錯誤", "") & ":" & gvNoByDate
                        bmADODB.WriteAPLog(App.EXEName, "GetNextXXNo", lsMsg)
                        msOrderSerno = 0
                    End If
                Else
                    If poFC.GetNextXXNo("O", gvNoByDate, msOrderSerno, msSerno) = False Then
                        lsMsg = _T("點單自動跳號錯誤", "") & ":" & gvNoByDate
                        bmADODB.WriteAPLog(App.EXEName, "GetNextXXNo", lsMsg)
                        msOrderSerno = 0
                    End If
                End If
                lsStage = ".09"
                ' With the time mark hidden, only digits 3-4 of the four-digit number are printed
                ' after "O". For example, 123 becomes "0123", which prints as "O23". Otherwise
                ' "0123" is printed in full.
                Select Case gvHideTimeMark
                    Case "Y"
                        lsMsg = _T("點單號", "") & " - O" & Mid(Format(msOrderSerno, "0000"), 3, 2)
                    Case Else
                        lsMsg = _T("點單號", "") & " - " & Format(msOrderSerno, "0000")  ' 20151204 避免號碼重複
                End Select
            End If
        End If

        lsStage = ".10"
        vFirstOrder = False
        ' The QR code is sent by EscMPO_QRCode as its own job before this document starts. It
        ' prints for the first order of a table or for a full reprint, and vFirstOrder then adds a
        ' dashed separator at the top of the slip.
        If msPrintOrderOpenCode = "Y" Then
            If CheckFirstOrder(vOPDate, pvOrderPID, pvOrderTime) = True Then
                WriteLog("FirstOrder")
                EscMPO_QRCode(vPrinter, orderH.TblName, orderH.ServID, orderH.Remark)    ' 20180105 顯示 SvrNo Remark
                vFirstOrder = True
            Else
                If pvOrderTime = "" Then
                    EscMPO_QRCode(vPrinter, orderH.TblName, orderH.ServID, orderH.Remark)   ' 20180105 顯示 SvrNo Remark
                    vFirstOrder = True
                End If
            End If
        End If

        lsStage = ".11"
        vsp.StartDoc()
        With vsp
            .TableSep = "#;"
            If vFirstOrder = True Then
                .Paragraph = "------------------------------------------" & vbCrLf
                .Paragraph = ""
            End If
            .TextAlign = TextAlignSettings.taCenterMiddle
            ' A configured top margin overrides the default offset of 100 below mvYLT.
            If mvTopMarginOrder > 0 Then
                .CurrentY = mvTopMarginOrder
            Else
                .CurrentY = mvYLT + 100
            End If
            lsStage = ".12"
            .CurrentX = mvXLT + 500
            .FontName = _T("細明體", "")
            .FontSize = miPrintOrderFontSizeH
            .FontBold = True
            ' The heading shows the table name when sequence numbers are suppressed, and the order
            ' PID otherwise.
            If msPrintNoSeqNo = "Y" Then
                .CtlText = _T("桌名", "") & ": " & orderH.TblName & vbCrLf
            Else
                .CtlText = _T("桌次", "") & ": " & pvOrderPID & vbCrLf
            End If
            lsStage = ".13"
            .LineSpacing = 110
            .SpaceBefore = 50
            If mvPrintOrderEnterTime = "Y" Then
                .FontSize = miPrintOrderFontSizeH
                .CurrentY = .CurrentY + 30
                .CtlText = "[" & _T("入座時間", "") & ":" & Format(vGuestTS, "HH:mm") & "]" & vbCrLf
            End If
            lsStage = ".14"
            Dim vCustNo As String = ""
            ' A remark of the form "CN:xxxx" carries a customer number, read from the fourth
            ' character on.
            If Mid(vTmp2, 1, 3) = "CN:" Then
                vCustNo = Mid(vTmp2, 4)
            End If
            ' For delivery orders, the customer name is looked up by that number and printed. It
            ' stays blank when no Cust row matches.
            If orderH.TblName = _T("外送", "") & "+" Then
                vCustName = ""
                vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                vSQL = vSQL & " Where CustNo = " & QuotStr(vCustNo, False)
                If poFC Is Nothing Then
                    vRS = goFC.Execute(vSQL, 0)
                Else
                    vRS = poFC.Execute(vSQL, 0)
                End If
                If vRS.EOF = False Then
                    vCustName = vRS("CustName") & ""
                End If
                .FontSize = 13
                .CurrentY = .CurrentY + 30
                vsp.Paragraph = _T("客戶", "") & ": " & vCustName
            End If

            Dim vTel As String = ""
            ' In check type "B", the customer's Tel1 is appended to the remark line with a phone
            ' label.
            If gvCustCheckType = "B" Then
                vSQL = "Select CUSTNO, CUSTNAME, Tel1 From Cust "
                vSQL = vSQL & " Where CustNo = " & QuotStr(vCustNo, False)
                If poFC Is Nothing Then
                    vRS = goFC.Execute(vSQL, 0)
                Else
                    vRS = poFC.Execute(vSQL, 0)
                End If
                If vRS.EOF = False Then
                    vTel = vRS("Tel1") & ""
                End If
                vTmp2 = vTmp2 & " " & _T("電話", "") & ":" & vTel
            End If

            lsStage = ".15"
            ' The remark line is printed bare when it starts with the main-table or table-count
            ' label, and otherwise prefixed with "[".
            If vTmp2 <> "" Then
                .FontSize = 13
                .CurrentY = .CurrentY + 30
                vTS = "("
                ' 20160129
                If Mid(vTmp2, 1, 2) = _T("主", "") & ":" _
                    Or Microsoft.VisualBasic.Left(Trim(vTmp2), 3) = _T("桌數", "") & ":" Then
                    vTS = ""
                Else
                    vTS = "["
                End If
                u = vTS & vTmp2
                .Paragraph = u
            End If
            .FontSize = 12
            .CurrentY = .CurrentY + 90
            ' Only the first five characters of the time are kept, so "12:34:56" prints as
            ' "12:34". Reprints show "  -  ".
            If pvOrderTime = "" Then
                vOrderTime = "  -  "
            Else
                vOrderTime = Mid(pvOrderTime, 1, 5)
            End If
            lsStage = ".16"
            ' The choice of header layout depends on three flags: no-seq-no, no-time and
            ' no-customer-ID.
            If msPrintNoSeqNo = "Y" Then
                If mvPrintOrderNoTime = "Y" Then
                    .CtlText = " " & _T("客數", "") & ": " & orderH.CustTotal & "   " & _T("人員", "") & ":" & FixLenLeft(CStr(vuID), 6) & vbCrLf
                Else
                    If ValFS(orderH.CustTotal) > 0 Then
                        .CtlText = "  " & _T("客數", "") & ": " & orderH.CustTotal & vbCrLf
                    End If
                    .CtlText = _T("點單時間", "") & ":" & vOrderTime & "   " & _T("人員", "") & ":" & FixLenLeft(CStr(vuID), 6) & vbCrLf
                End If
            Else
                ' 20150415
                If mvPrintOrderNoCustID = "Y" Then
                    ' 20170330
                    .CtlText = lsMsg & "      " & _T("時間", "") & ":" & vOrderTime & vbCrLf
                Else
                    .CtlText = lsMsg & ""
                    If ValFS(orderH.CustTotal) > 0 Then
                        .CtlText = "     " & _T("客數", "") & ":" & orderH.CustTotal & vbCrLf
                    Else
                        .CtlText = vbCrLf
                    End If
                    If mvPrintOrderNoTime = "Y" Then
                        .CtlText = _T("人員:", "") & " " & FixLenLeft(CStr(vuID), 6) & vbCrLf
                    Else
                        .CtlText = _T("點單:", "") & " " & vOrderTime & "   " & _T("人員:", "") & FixLenLeft(CStr(vuID), 6) & vbCrLf ' 20170301
                    End If
                End If
            End If
            lsStage = ".17"
            .CurrentY = .CurrentY + 50
            .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
            .FontBold = False
            .TableBorder = TableBorderSettings.tbNone
            ' In these vsp table formats, "<", "^" and ">" align left, centre and right, the
            ' numbers are column widths, "#" separates columns and ";" ends a row, matching
            ' TableSep. The layouts are name/qty, name/qty/check box, or name/qty/amount.
            If msPrintOrderNoAmt = "Y" Then
                vTmp1 = "<2650#>900"
                u = "      " & _T("品名", "") & "#" & _T("數量", "") & ";"
            Else
                If mvPrintOrderAddBox = "Y" Then
                    .LineSpacing = 120
                    vTmp1 = "<2350#^700#^600"
                    u = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("確認", "") & ";"
                Else
                    vTmp1 = "<2250#^700#>700"
                    u = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("金額", "") & ";"
                End If
            End If
            .AddTable(vTmp1, "", u)
            .FontBold = False
            .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
            .CurrentY = .CurrentY + 100
        End With

        lsStage = ".18"
        vTotalAmt = 0
        vSunItem = 0
        vTtlQty = 0

        vsp.TextAlign = TextAlignSettings.taCenterMiddle
        vsp.FontSize = miPrintOrderFontSize
        vsp.FontBold = False

        ' The body columns use their own widths, which differ from the heading row's widths.
        If msPrintOrderNoAmt = "Y" Then
            vTmp1 = "2650#>900"
        Else
            vTmp1 = "2400#>450#>800"
        End If

        ' vOID holds the list-all flag. It lets a double line be drawn once, before the first row
        ' of the current round, when earlier rounds are also listed.
        vOID = ""
        vOID = msPrintOrderListAll
        vOAmt = 0

        lsStage = ".19"
        Do While Not vTD.EOF
            lsStage = ".20"
            vItemName = vTD.Item("ItemName") & ""
            vItemType = vTD.Item("ItemType") & ""
            vServQty = Val(vTD.Item("Qty") & "")
            viPrice = Val(vTD.Item("Price") & "")
            viAmt = Val(vTD.Item("Amt") & "")
            vPriceCap = vTD.Item("PriceCap") & ""
            vTypeNo = vTD.Item("Remark") & ""

            If mvChkOrderSort = "Y" Then
                mvDelMark = ""
            Else
                mvDelMark = vTD.Item("DelMark") & ""
            End If
            vOrderTime = vTD.Item("OrderTime") & ""
            vServType = vTD.Item("ServType") & ""
            ' Names ending in ")" drop the price-cap labels for regular and small. Other names
            ' drop only the market-price label.
            If Microsoft.VisualBasic.Right(vItemName, 1) = ")" Then
                Select Case vPriceCap
                    Case _T("例", ""), _T("小", "")
                        vPriceCap = ""
                End Select
            Else
                If vPriceCap = _T("時價", "") Then
                    vPriceCap = ""
                End If
            End If

            lsStage = ".21"
            ' An item name ending in "-." counts as deleted; it is neither printed nor counted.
            If vItemName.Length > 1 Then
                If Microsoft.VisualBasic.Right(vItemName, 2) = "-." Then GoTo SkipLoop1 '"-."視同刪除, 不列印
            End If
            ' A "------" row only draws a separator and is not counted as an item.
            If vItemName = "------" Then
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, 3500, vsp.CurrentY)
                vsp.CurrentY = vsp.CurrentY + 200
            Else
                lsStage = ".22"
                '-- 20230113
                If viPrice >= 0 Then
                    vSunItem = vSunItem + 1
                End If
                ' With add-line on, a rule is drawn between items but never before the first
                ' counted one.
                If vSunItem > 1 Then
                    If mvPrintOrderAddLine = "Y" Then
                        vsp.CurrentY = vsp.CurrentY + 100
                        vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, 3500, vsp.CurrentY)
                        vsp.CurrentY = vsp.CurrentY + 200
                    End If
                End If

                lsStage = ".23"
                ' S2/SX rows get a "〜" prefix and, when the name is shorter than 7 characters,
                ' their type remark inline, which clears it so it is not printed again below. A
                ' and T rows are wrapped in parentheses.
                Select Case vItemType
                    Case "S1", "SN"
                    Case "S2", "SX"
                        vItemName = "〜" & vItemName
                        If Not (vTypeNo = "") And Len(vItemName) < 7 Then
                            vItemName = vItemName & "[" & vTypeNo & "]"
                            vTypeNo = ""
                        End If
                        vTtlQty = vTtlQty + vServQty
                    Case "A1", "AN"
                        vItemName = " (" & vItemName & ")"
                        vTtlQty = vTtlQty + vServQty
                    Case "T1", "TN"
                        vItemName = " (" & vItemName & ")"
                    Case Else
                        vTtlQty = vTtlQty + vServQty
                End Select

                lsStage = ".24"
                ' vTotalAmt sums the amounts exempt from the service charge. These are the NS, NI,
                ' SN, SX, AN and TN types, plus every row when take-out is exempt and the area is
                ' 90 or above, the table number is 0, or the row's service type is take-out.
                Select Case vItemType
                    Case "NS", "NI", "SN", "SX", "AN", "TN"
                        vTotalAmt = vTotalAmt + viAmt
                    Case Else
                        If mvTakeOutNS = "Y" Then
                            If Val(orderH.AreaNo) >= 90 Or orderH.TblNo = 0 Then
                                vTotalAmt = vTotalAmt + viAmt
                            Else
                                If vServType = _T("外帶", "") Then
                                    vTotalAmt = vTotalAmt + viAmt
                                End If
                            End If
                        End If
                End Select
                lsStage = ".25"
                If msPrintOrderNoAmt = "Y" Then
                    u = vItemName
                    If vPriceCap <> "" Then
                        u = u & "-" & vPriceCap
                    End If
                    ' A row with amount 0 and DelMark "F" is marked complimentary instead of
                    ' showing 0.
                    If viAmt = 0 And UCase(mvDelMark) = "F" Then
                        u = u & "[" & _T("招待", "") & "]"
                    End If
                    u = u & "#" & vServQty & ";"
                Else
                    If mvPrintOrderAddBox = "Y" Then
                        u = ""
                        If vPriceCap = "" Then
                            u = u & vItemName & "#"
                        Else
                            u = u & vItemName & "-" & vPriceCap & "#"
                        End If
                        u = u & vServQty & "#[ ];"
                    Else
                        u = ""
                        If vPriceCap = "" Then
                            u = u & vItemName & "#"
                        Else
                            u = u & vItemName & "-" & vPriceCap & "#"
                        End If
                        u = u & vServQty & "#"
                        If viAmt = 0 And UCase(mvDelMark) = "F" Then
                            u = u & _T("招待", "") & ";"
                        Else
                            u = u & viAmt & ";"
                        End If
                    End If
                End If
                lsStage = ".26"
                ' Example: with earlier rounds listed, the first row of the current round gets the
                ' double line. No line is drawn when that row is also the first counted item
                ' (vSunItem = 1). vOID is cleared either way, so this happens once.
                If vOID = "Y" Then
                    If vOrderTime = pvOrderTime Then
                        If vSunItem = 1 Then
                            vOID = ""
                        Else
                            vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
                            vsp.CurrentY = vsp.CurrentY + 30
                            vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
                            vsp.CurrentY = vsp.CurrentY + 100
                            vOID = ""
                        End If
                    End If
                End If
                vsp.AddTable(vTmp1, "", u)
                lsStage = ".27"
                ' A type remark gets its own full-width row. It has a " -> " prefix unless
                ' add-line is on or the remark is longer than 12 characters.
                If vTypeNo <> "" Then
                    If mvPrintOrderAddLine = "Y" Or Len(vTypeNo) > 12 Then
                        vsp.AddTable("<3680;", "", "" & vTypeNo & ";")
                    Else
                        vsp.AddTable("<3680;", "", " -> " & vTypeNo & ";")
                    End If
                End If
                ' vOAmt sums every printed item row, including negative prices, and becomes the
                ' subtotal.
                vOAmt = vOAmt + viAmt
                lsStage = ".28"
            End If
SkipLoop1:
            vTD.MoveNext()
        Loop  ' Detail

        lsStage = ".29"
        vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
        vsp.FontSize = 12
        vsp.FontBold = False
        vsp.CurrentY = vsp.CurrentY + 50
        ' The item count is vSunItem, so skipped, separator and negative-price rows are excluded.
        vsp.Paragraph = " " & "<" & _T("共", "") & vSunItem & _T("項", "") & ">" ' 共 ... 項

        lsStage = ".30"
        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 14
        vsp.FontBold = True
        vsp.TableBorder = TableBorderSettings.tbNone
        vsp.TextAlign = TextAlignSettings.taCenterMiddle
        ' Totals print only when the total flag is on. The service charge prints only when the SVC
        ' flag is also on.
        If msPrintOrderTotal = "Y" Then
            vTmp1 = ">1800#<1600;"
            u = _T("小計", "") & ":" & "#" & FormatFS(vOAmt, gAmtFmt) & _T("元", "") & ";"  '小計 ... 元
            vsp.AddTable(vTmp1, "", u)

            If msPrintOrderSVC = "Y" Then
                If msPrintOrderListAll = "Y" Then
                    ' The service charge is applied to the subtotal minus exempt amounts and
                    ' rounded half up. For example, a subtotal of 1000, exempt 200 and a rate of
                    ' 10 give Int(800*10/100+0.5) = 80, so the grand total is 1080.
                    vServiceAmt = Int((vOAmt - vTotalAmt) * Val(mvServiceRate) / 100 + 0.5)
                    u = _T("服務費", "") & ":" & "#" & FormatFS(vServiceAmt, gAmtFmt) & _T("元", "") & ";" ' 服務費 ... 元
                    vsp.AddTable(vTmp1, "", u)
                    ' 20151014
                    vTotalAmt = vOAmt + vServiceAmt
                    u = _T("合計", "") & ":" & "#" & FormatFS(vTotalAmt, gAmtFmt) & _T("元", "") & ";" ' 合計 ... 元
                    vsp.AddTable(vTmp1, "", u)
                Else
                    '---- 20220824
                    Dim vOrderAdditionalAmt As Decimal = 0
                    ' Without list-all, the amounts shown come from the variables passed to
                    ' CalcOrderService for this order and table, not from the rows printed above.
                    Call CalcOrderService(vOPDate, orderH.OrderPID _
                        , orderH.AreaNo, orderH.TblNo, orderH.TblName, vServiceAmt, vOrderAmt, vOrderAdditionalAmt)
                    u = _T("總消費", "") & ":" & "#" & FormatFS(vOrderAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(vTmp1, "", u)
                    If mvCalcService = "Y" Then
                        u = _T("服務費", "") & ":" & "#" & FormatFS(vServiceAmt, gAmtFmt) & _T("元", "") & ";" ' 服務費 ... 元
                        vsp.AddTable(vTmp1, "", u)
                    End If
                    If vOrderAdditionalAmt <> 0 Then
                        u = _T("抵扣額", "") & ":" & "#" & FormatFS(vOrderAdditionalAmt, gAmtFmt) & _T("元", "") & ";"
                        vsp.AddTable(vTmp1, "", u)
                    End If
                    ' The grand total adds the additional amount as given, so a deduction has to
                    ' arrive as a negative value.
                    vTotalAmt = vOrderAmt + vServiceAmt + vOrderAdditionalAmt
                    u = _T("總金額", "") & ":" & "#" & FormatFS(vTotalAmt, gAmtFmt) & _T("元", "") & ";" ' 總金額 ... 元
                    vsp.AddTable(vTmp1, "", u)
                End If
            End If
        End If

        lsStage = ".31"
        ' Every OrderRemark code in xxCode prints as a footer line, in Code order.
        vSQL = "Select * From xxCode Where CodeType = 'OrderRemark' Order By Code"
        If (poFC Is Nothing) Then
            vTD = goFC.Execute(vSQL, 0)
        Else
            vTD = poFC.Execute(vSQL, 0)
        End If
        If vTD.EOF = False Then
            vsp.FontSize = 12
            vsp.FontBold = False
            vsp.CurrentY = vsp.CurrentY + 50
            Do While Not vTD.EOF
                vsp.Paragraph = "   " & vTD.Item("Dscp") & ""
                vTD.MoveNext()
            Loop
        End If

        lsStage = ".32"
        If msPrintOrderTableAgain = "Y" Then
            vsp.CurrentY = vsp.CurrentY + 50
            vsp.Paragraph = " [" & _T("桌次", "") & ":" & pvOrderPID & "]" ' 桌次
        End If

        lsStage = ".33"
        vsp.FontBold = True
        vsp.TextAlign = TextAlignSettings.taCenterMiddle
        vsp.FontSize = 10
        vsp.CurrentY = vsp.CurrentY + 100
        ' 20151209
        vsp.CurrentX = mvXLT + 50
        ' mvSlipRemark prints as the slip's closing remark, starting 50 twips in from the left
        ' edge.
        vsp.Paragraph = mvSlipRemark

        vsp.FontBold = False
        ' The business date printed here is the global gOPDate, not the order's own date.
        vsp.Paragraph = "[" & gOPDate & "] "    ' 20150515

        ' The slip is sent to the printer only when EndDoc runs. True is set after this, or after
        ' the error handler resumes past this point.
        vsp.EndDoc()
        lsStage = ".End"
        PrintOrderS1 = True
' Both the no-items jump and the normal path end here, and the error handler is switched off for
' the exit.
ExitSub1:
        On Error Resume Next
        Exit Function
' Logs the failing stage and resumes at the next statement, so a single failed step does not stop
' the slip from being completed.
ErrHand:
        ErrorSave("frmTM88_PrintOrderS1" & lsStage, "")
        Resume Next
    End Function


End Class
