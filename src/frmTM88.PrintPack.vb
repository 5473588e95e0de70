' Prints a takeout packing slip for one open order on the form's vsp print control, or hands the
' job to a 58 mm or ESC variant when the AP7\KP registry settings ask for one. The order header is
' read first. Its AreaNo and TblNo decide which ORDERI lines are picked up and whether a customer
' block is added. The item rows are then written as a two-column table, followed by an optional
' order total, a meal-count line or a per-KPTYPE summary, optional footer remarks and a bell
' control character. Work is shared with the rest of the form through vsp, vSQL and the mv/ms
' layout and option fields. Option Compare Text makes every string comparison here
' case-insensitive, so "y" matches "Y" and "s1" matches "S1".
Option Compare Text

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

#Region " 打包單 PrintPack()"

    ''' <summary>
    ''' Returns False unless a slip reaches EndDoc. When a 58 mm or ESC routine handles the job, the
    ''' result of that routine is returned instead.
    ''' </summary>
    Function PrintPack(ByVal psOrderPID As String, _
    ByVal psOrderTime As String, _
    ByVal psPackPrinter As String) As Object

        ' Any runtime error jumps to Err1, which calls ErrorProc("PrintPack") and exits with
        ' whatever return value was set so far.
        On Error GoTo Err1
        PrintPack = False

        Dim rs As FitsRS
        Dim lsMsg As String = ""
        Dim lsLp, lsOPrinter, lsPackPrinter, lsPrinter, lsSQLWhere As String
        Dim llDownTXID, I As Integer
        Dim lsPrinterDown As String = ""
        Dim lsTmp As String
        Dim lrTblH As ORDERH
        Dim lbBell, lbPrintDown, lbPrintPOS, llFound
        Dim lsPort, lsLoc, lsFileName, lsText As String
        Dim lsItemName, lsUnit
        Dim lsItemType, lsRefKPType As String
        Dim liAmtDot As Decimal
        Dim lcAmt
        Dim lcPrice As Decimal
        Dim lcQty
        Dim lcMealNum, lcTmp As Decimal
        Dim liPack, liQty2 As Decimal
        Dim liSeq As Integer
        Dim lsText2 As String
        Dim lsFmt, lsFmt2, lsAlign As String
        Dim lsPackUnit, lsTmp1, lsKPDscp, lsCheckNo As String
        Dim lsPackPrinter58, lsPackPrinterESC As String
        Dim lsItemNo, lsOrderUserID, lsOrderRemark, lsRemark1, lsRemark2
        Dim lsSpecCap, lcSpecCapTmp As Object
        Dim lcTotalAmt As Decimal
        Dim lsCustName, lsTel, lsBillAddr1, lsBillAddr2
        lcTotalAmt = 0
        lcTmp = 0 : lcPrice = 0 : liAmtDot = 0
        lsTmp = ""
        ' Keeps the requested printer name so it can be assigned to vsp.Device below.
        lsTmp1 = psPackPrinter
        lsPackPrinter58 = "" : lsPackPrinterESC = ""
        ' Routing works like this. With PrintPack58mm = "Y", ESC = "Y" goes to PrintPack58mm and
        ' anything else goes to PrintPack58S1. Without it, ESC = "Y" goes to PrintPackESC. Only
        ' the remaining case continues into the TM-88 vsp layout below.
        lsPackPrinterESC = GetSetting("AP7", "KP", "PrintPackESC", "")
        lsPackPrinter58 = GetSetting("AP7", "KP", "PrintPack58mm", "")
        If lsPackPrinter58 = "Y" Then
            If lsPackPrinterESC = "Y" Then
                Return PrintPack58mm(psOrderPID, psOrderTime, psPackPrinter)
            Else
                Return PrintPack58S1(psOrderPID, psOrderTime, psPackPrinter)
            End If
        Else    'TM-88
            If lsPackPrinterESC = "Y" Then
                Return PrintPackESC(psOrderPID, psOrderTime, psPackPrinter)
            End If
        End If

        ' The device must be chosen before StartDoc, because the whole document is built on it.
        vsp.Device = lsTmp1

        ' The flag is inverted: NoBell = "Y" sets lbBell True, and the bell character at the end
        ' is written only while lbBell is False.
        If GetSetting("AP7", "KP", "NoBell", "") = "Y" Then
            lbBell = True
        Else
            lbBell = False
        End If

        lrTblH = New ORDERH

        '---先查ORDERH
        vSQL = " SELECT *"
        ' Only a header whose OPDate is still Null counts. If none is found, a message is logged
        ' and shown, and the function exits returning False.
        vSQL += " From ORDERH"
        vSQL += " Where OPDate Is Null"
        vSQL += "   AND OrderPID = " & QuotStr(psOrderPID, False)
        rs = goFC.Execute(vSQL, 0)
        If rs.EOF Then
            lsMsg = _T("無法讀取點單資料", "") & psOrderPID
            WriteLog(lsMsg)
            frmMsg.ShowMsg(lsMsg, "", False)
            Exit Function
        Else
            lrTblH.AreaNo = rs!AreaNo
            lrTblH.CheckNo = rs!CheckNo
            lrTblH.CustTotal = rs!CustTotal
            lrTblH.OPDate = rs!OPDate
            lrTblH.OrderDate = rs!OrderDate
            lrTblH.OrderPID = rs!OrderPID
            lrTblH.TblName = rs!TblName
            lrTblH.TblNo = rs!TblNo
            lrTblH.TblSeq = rs!TblSeq
            lrTblH.UserID = rs!UserID
            lrTblH.AreaNo = rs!AreaNo
            ' Appending "" turns a Null Remark, BillTime or UserID into an empty string, so the
            ' later <> "" tests and text joins work.
            lrTblH.Remark = rs!Remark & ""
            lrTblH.BillTime = rs!BillTime & ""
            lrTblH.UserID = rs!UserID & ""
        End If


        '---查ORDERI
        vSQL = " SELECT *"
        vSQL += " From ORDERI"
        vSQL += " Where OrderPID = " & QuotStr(psOrderPID, False)
        vSQL += "   AND OPDate Is Null"
        If psOrderTime <> "" Then
            vSQL += "   AND OrderTime = " & QuotStr(psOrderTime, False)
        End If
        ' When AreaNo is 90 or more, or TblNo is 0, every open line is taken. Otherwise only lines
        ' whose ServType starts with the _T("外") result are taken. For example, AreaNo 5 with
        ' TblNo 12 is filtered, while AreaNo 91 is not. An empty psOrderTime selects all open
        ' lines of the order rather than a single round.
        If (ValFS(lrTblH.AreaNo) >= 90) Or ValFS(lrTblH.TblNo) = 0 Then
        Else
            vSQL += "   AND ServType like '" & _T("外", "") & "%' "
        End If
        vSQL += "   ORDER BY ListNO"

        ' In sort-by-type mode the query is replaced by a grouped one. Identical lines collapse
        ' into one row with summed Qty and Amt, so two rows of the same item with Qty 1 print as
        ' one row with Qty 2. The join to MenuItem on TypeNo and ItemName lets rows sort by menu
        ' ItemNo.
        If mvSortByType = "Y" Then
            vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType , " & _
            " i.Price , i.PriceCap, i.ServType, i.RefKPType "
            vSQL += " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
            vSQL += " From ORDERI i Left Join MenuItem mi "
            vSQL += "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL += " WHERE i.OrderPID = " & QuotStr(psOrderPID, False)
            vSQL += "   AND i.OPDate Is Null"
            If (ValFS(lrTblH.AreaNo) >= 90) Or ValFS(lrTblH.TblNo) = 0 Then
            Else
                vSQL += "   AND ServType like '" & _T("外", "") & "%' "
            End If
            If psOrderTime <> "" Then
                vSQL += "   AND OrderTime = " & QuotStr(psOrderTime, False)
            End If
            vSQL += " Group by i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , " & _
            "i.Price , i.PriceCap, i.ServType, i.RefKPType" & _
            ", i.OrderUserID  , i.Remark"
            vSQL += " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , " & _
            "i.Price , i.PriceCap, i.ServType, i.RefKPType" & _
            ", i.OrderUserID  , i.Remark"
        End If

        rs = goFC.Execute(vSQL, 0)
        ' With no matching lines, only the SQL is logged, nothing is printed, and the function
        ' returns False.
        If rs.EOF Then
            lsMsg = "SQL:" & vSQL
            WriteLog(lsMsg)
        Else
            '將---XX片-1到 Server --> 轉為 order pid 的XX片
            lsCheckNo = LeftFS(psOrderPID, InStr(psOrderPID, "-") - 1)
            vsp.StartDoc()

            With vsp
                .TableSep = "#;"
                .SpaceBefore = 50 : .LineSpacing = 110
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterBottom
                .FontName = "Arial"
                .CurrentX = 500
                .FontSize = 14
                .Paragraph = "  " & _T("<打包單>", "")
                .CurrentX = mvXLT + 200 : .CurrentY = .CurrentY + 100
                .FontBold = True : .FontSize = 18
                ' The bare check number replaces the full order id when either option is set.
                If msPrintNoSeqNo = "Y" Or gvHideTimeMark = "P" Then
                    .Paragraph = lsCheckNo
                Else
                    .Paragraph = psOrderPID
                End If

                .CurrentX = mvXLT + 50 : .CurrentY = .CurrentY + 100 : .FontBold = False : .FontSize = 12
                ' An empty order time marks a reprint, so the current HH:mm is shown. Otherwise
                ' the first five characters of the order time are used, e.g. "12:34:56" becomes
                ' "12:34". The text stays on the current line, and the following Paragraph ends
                ' that line.
                If psOrderTime = "" Then
                    .CtlText = _T("補印:", "") & "" & FormatFS(Now(), "HH:mm") & _
                        "  " & _T("人員:", "") & FixLenLeft(lrTblH.UserID, 6)
                Else
                    .CtlText = _T("點單:", "") & "" & LeftFS(psOrderTime, 5) & _
                    "  " & _T("人員:", "") & FixLenLeft(lrTblH.UserID, 6)
                End If

                If ValFS(lrTblH.CustTotal) > 0 Then
                    .Paragraph = "  " & _T("客數:", "") & lrTblH.CustTotal
                Else
                    .Paragraph = ""
                End If

                ' Remark takes priority over BillTime; at most one of them is printed in brackets.
                If lrTblH.Remark <> "" Then
                    .CurrentY = .CurrentY + 30
                    .FontSize = 14
                    lsText = "  [" & lrTblH.Remark & "]"
                    .Paragraph = lsText
                Else
                    If lrTblH.BillTime <> "" Then
                        .CurrentY = .CurrentY + 30
                        .FontSize = 14
                        lsText = "  [" & lrTblH.BillTime & "]"
                        .Paragraph = lsText
                    End If
                End If

                .CurrentY = .CurrentY + 50
                .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                .FontSize = 12 : .LineSpacing = 110 : .SpaceBefore = 70 : .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
                ' TableSep "#;" makes # split columns and ; end a row. With msKPAlertQty = "Y",
                ' quantity goes first in a 900-wide centered column; otherwise the 2700-wide name
                ' column comes first and quantity is right-aligned. lsFmt is reused for every item
                ' row so rows line up with this header.
                If msKPAlertQty = "Y" Then
                    lsFmt = "^900#<2700"
                    lsText = _T("數量#      品名;", "")
                Else
                    lsFmt = "<2700#>900"
                    lsText = _T("      品名#數量;", "")
                End If

                .AddTable(lsFmt, "", lsText)
                .FontBold = False
                .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                .CurrentY = .CurrentY + 100
            End With

            lcTotalAmt = 0 : liSeq = 0 : lcMealNum = 0

            While Not rs.EOF
                lsItemName = rs!ItemName & ""
                lsItemType = rs!ItemType & ""
                lcQty = ValFS(rs!Qty & "")
                lcAmt = ValFS(rs!Amt & "")
                lcSpecCapTmp = rs!PriceCap & ""
                lsRemark2 = rs!Remark & ""
                vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterBottom
                vsp.FontSize = mvPrintPackFontSize
                vsp.FontBold = False
                liSeq = liSeq + 1
                ' S1/SN, S2/SX and any unlisted type add to the meal count. A1/AN and T1/TN lines
                ' are shown in parentheses and not counted. For example, S1 Qty 2, A1 Qty 2 and X
                ' Qty 1 give lcMealNum 3, while liSeq counts all three rows.
                Select Case lsItemType
                    Case "S1", "SN" '--正常餐份
                        lcMealNum += lcQty
                    Case "S2", "SX" '--減份/正常部門
                        lsItemName = " -" & lsItemName
                        lcMealNum += lcQty
                    Case "A1", "AN" '--加選項/正常部門
                        lsItemName = " (" & lsItemName & ")"
                    Case "T1", "TN" '--加菜碼/正常部門
                        lsItemName = " (" & lsItemName & ")"
                    Case Else
                        lcMealNum += lcQty
                End Select

                lsText = ""
                ' A non-empty PriceCap is appended with a dash, so "Beef" with "Large" prints as
                ' "Beef-Large".
                If lcSpecCapTmp = "" Then
                    lsText = lsText & lsItemName
                Else
                    lsText = lsText & lsItemName & "-" & lcSpecCapTmp
                End If
                ' The _T("外帶") text is stripped from the line remark, and whatever remains is
                ' bracketed after the name.
                lsRemark2 = Replace(lsRemark2, _T("外帶", ""), "")
                If lsRemark2 <> "" Then
                    lsText = lsText & " [" & lsRemark2 & "]"
                End If
                If msKPAlertQty = "Y" Then
                    lsText = lcQty & "#" & lsText & ";"
                Else
                    lsText = lsText & "#" & lcQty & ";"
                End If
                vsp.AddTable(lsFmt, "", lsText)
                ' Amounts of every row are summed, option and add-on lines included.
                lcTotalAmt += lcAmt
                rs.MoveNext()
            End While

            vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
            lcTotalAmt = TrimAmtFS(lcTotalAmt)

            ' The order total is printed only when msPrintOrderTotal is "Y".
            If msPrintOrderTotal = "Y" Then
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.FontSize = 14
                vsp.FontBold = True
                vsp.TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
                vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterBottom
                lsFmt = ">1800#<1600;"
                lsText = _T("點單金額:", "") & "#" & FormatFS(lcTotalAmt, gAmtFmt) & ";"
                vsp.AddTable(lsFmt, "", lsText, "", "", True)
            End If

            vsp.FontSize = 14
            vsp.FontBold = False
            vsp.CurrentY = vsp.CurrentY + 150

            'Count total meal quantity
            If mvPackSumKPTYPE = "Y" Then

                ' This summary re-reads ORDERI ungrouped and drops the A1/AN/T1/TN types, matching
                ' the counting in the item loop. For dine-in tables it matches ServType against
                ' three exact _T values instead of a prefix, then prints one "description : qty 份"
                ' line per RefKPType.
                vSQL = " SELECT RefKPTYPE, sum(Qty) as SumQty "
                vSQL += " From ORDERI"
                vSQL += " Where OrderPID = " & QuotStr(psOrderPID, False)
                vSQL += "   AND OPDate Is Null"
                If psOrderTime <> "" Then
                    vSQL += "   AND OrderTime = " & QuotStr(psOrderTime, False)
                End If

                vSQL += "   AND ItemType <> 'A1' "
                vSQL += "   AND ItemType <> 'AN' "
                vSQL += "   AND ItemType <> 'T1' "
                vSQL += "   AND ItemType <> 'TN' "
                'ITEMTYPE: 'AN','TN' => AREA< 90
                If (ValFS(lrTblH.AreaNo) >= 90) Or ValFS(lrTblH.TblNo) = 0 Then
                Else        'servtype會是中文，所以要轉語言
                    vSQL += "   AND ServType in ( " & QuotStr(_T("外帶", ""), False) & _
                    ", " & QuotStr(_T("外賣", ""), False) & ", " & QuotStr(_T("外送", ""), False) & ") "
                End If

                vSQL += "  Group By RefKPTYPE "

                rs = goFC.Execute(vSQL, 0)
                lsRefKPType = "" : lsKPDscp = ""
                While Not rs.EOF
                    lsRefKPType = rs!RefKPType & ""
                    lcMealNum = ValFS(rs!SumQTy & "")
                    ' If no KPTYPE description is found, the description falls back to the
                    ' RefKPType code followed by the _T("部門") text.
                    If Not GetCodeDscp("KPTYPE", lsRefKPType, lsKPDscp, "", Nothing) _
                    Then lsKPDscp = lsRefKPType & _T("部門", "")

                    lsText = "  " & lsKPDscp & " : " & lcMealNum & _T("份", "")
                    vsp.Paragraph = lsText
                    rs.MoveNext()
                End While
                vsp.Paragraph = FormatFS(DateTime.Now, "YYYY/MM/DD")
            Else
                ' Without the KPTYPE summary, one line shows the time, the row count and the meal
                ' count, e.g. 5 rows and 3 meals give "<項5, 份數:3>".
                vsp.Paragraph = FormatFS(Now(), "MM/DD HH:mm") & " <" & _T("項", "") & liSeq & ", " & _
                _T("份數:", "") & lcMealNum & "> "
            End If

            '客戶資料要到Cust檔找
            lsPrinter = ""
            ' A missing PrintPackAddr parameter counts as "N", and the value is uppercased before
            ' the "Y" test. AreaNo 99 always forces "N".
            If Not goFC.GetParamValue("PrintPackAddr", lsPrinter) Then
                lsPrinter = "N"
            Else
                lsPrinter = UCase(lsPrinter)
            End If

            If ValFS(lrTblH.AreaNo) = 99 Then
                lsPrinter = "N" '外送
            End If


            If lsPrinter = "Y" Then
                '2009/06/19 改為依ORDERH.AREANO判斷
                If ValFS(lrTblH.AreaNo) >= 91 Or LeftFS(lsCheckNo, 2) = _T("外送", "") Then

                    lsTel = "" : lsBillAddr1 = "" : lsBillAddr2 = "" : lsCustName = "" : lsRemark1 = ""
                    If ValFS(lrTblH.AreaNo) >= 91 Then
                        ' For these areas the check number is the customer name, and Tel1 falls
                        ' back to Mobile when empty.
                        vSQL = "Select Tel1 , BillAddr1 , BillAddr2, Remark1, Mobile From Cust "
                        vSQL += " Where CustName = " & QuotStr(lsCheckNo, False)
                        rs = goFC.Execute(vSQL, 0)
                        If Not rs.EOF Then
                            lsCustName = lsCheckNo
                            lsTel = rs!Tel1 & ""
                            If lsTel = "" Then
                                lsTel = rs!Mobile & ""
                            End If
                            lsBillAddr1 = rs!BillAddr1 & ""
                            lsBillAddr2 = rs!BillAddr2 & ""
                            lsRemark1 = rs!Remark1 & ""
                        End If
                    Else
                        vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                        '這是VB程式判斷到是Non-Space就做
                        vSQL += " Where CustNo = " & QuotStr(lrTblH.Remark, False)
                        rs = goFC.Execute(vSQL, 0)
                        If Not rs.EOF Then
                            lsCustName = rs!CUSTNAME & ""
                            lsTel = rs!CustNO & ""
                            lsBillAddr1 = rs!BillAddr1 & ""
                            lsBillAddr2 = rs!BillAddr2 & ""
                            lsRemark1 = rs!Remark1 & ""
                        End If
                    End If

                    ' The "." line separates the customer block from the summary above.
                    vsp.Paragraph = "."
                    vsp.Paragraph = _T("客戶", "") & ":" & lsCustName
                    vsp.Paragraph = _T("電話", "") & ":" & lsTel
                    vsp.Paragraph = _T("地址", "") & ":" & lsBillAddr1 & "" & lsBillAddr2
                    vsp.Paragraph = _T("備註", "") & ":" & lsRemark1
                End If
            End If

            vsp.FontSize = 11
            ' Footer texts print only when configured, each indented by a space at font size 11.
            If mvPrintPackRemark1 <> "" Then
                vsp.Paragraph = " " & mvPrintPackRemark1
            End If
            If mvPrintPackRemark2 <> "" Then
                vsp.Paragraph = " " & mvPrintPackRemark2
            End If
            vsp.FontBold = False
            ' Writes "C" in the font named "control" at size 10, only when NoBell was not "Y".
            If lbBell = False Then
                vsp.FontSize = 10
                vsp.FontName = "control"
                vsp.CtlText = "C"
            End If
            lbBell = True

            ' The slip is output only at EndDoc, and only then is True returned.
            vsp.EndDoc()
            PrintPack = True
        End If

        ' The normal path exits here so it never falls into the Err1 handler below.
        On Error Resume Next
        Exit Function
Err1:
        ErrorProc("PrintPack")
        Exit Function
        Resume Next

    End Function
#End Region

End Class
