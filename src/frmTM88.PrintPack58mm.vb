' Prints a takeout packing slip for one order on a 58mm receipt printer by sending text and
' ESC/POS control bytes through EP_Open, EP_Put and EP_Close. PrintPack58mm reads the order header
' from ORDERH, then the order lines from ORDERI, filtered by order time and service type and
' optionally grouped by item. It prints a header, one line per item with its remark, a portion
' count, an optional subtotal and, for delivery-type orders, a customer block taken from Cust,
' then cuts the paper. Module-level flags such as mvSortByType, msKPAlertQty, mvPackSumKPTYPE and
' msPrintOrderTotal choose between layouts. Option Compare Text makes every string comparison in
' the file case-insensitive, including the item-type Select Case and the printer-name test.
Option Compare Text

Partial Public Class frmTM88
    Inherits Form

    '
    '

    Const PASSTHROUGH As Integer = 19


#Region "廚單/打包單/收據 58mm"

    ''' <summary>
    ''' Returns True only after the whole slip, including the cut command, has been sent. When
    ''' psOrderTime is nonempty, only lines from that OrderTime batch print; when it is empty, all
    ''' open lines of the order print.
    ''' </summary>
    Function PrintPack58mm(ByVal psOrderPID As String, ByVal psOrderTime As String, ByVal psPackPrinter As String) As Boolean
        Dim llDev As IntPtr
        '
        On Error GoTo Err_Handler
        ' Set to False first so that every GoTo Exit_Here and the error path return False.
        PrintPack58mm = False
        ' The printer is opened before any order data is read, so every exit below, including the
        ' missing-order ones, passes through EP_Close at Exit_Here.
        If Not EP_Open(psPackPrinter, llDev, 9600, 0) Then
            Call frmMsg.ShowMsg(_T("無法連接出單機", "") & ":" & psPackPrinter, "", False)
            GoTo Exit_Here
        End If

        ' The bell flag is True when the NoBell setting is "Y" or the printer name is CPrinter in
        ' any letter case; otherwise it is False.
        If GetSetting("AP7", "KP", "NoBell", "") = "Y" Then                 ' No Bell Off
            mvBELL_FLAG = True
        Else
            If psPackPrinter = "CPrinter" Then
                mvBELL_FLAG = True
            Else
                mvBELL_FLAG = False
            End If
        End If

        DoEvents()
        '
        Dim wkOrderPID As Object
        Dim rsT As FitsRS
        Dim wk As New ORDERH
        Dim vStr As String
        Dim vDbFlag As String
        Dim rsD As FitsRS
        Dim wkItemName As Object
        Dim wkItemType As Object
        Dim wkListNo As Object
        Dim wkPriceCap As String
        Dim wkQty As Object
        Dim wkAmt As Object
        Dim wkDataCap As Object
        Dim wkSumAmt As Object
        Dim wkCount As Object
        Dim wkSumItemQty As Object
        Dim wkRemark As Object
        '
        Dim wkRefKPName As String
        Dim lsKPtypeName As String
        '
        Dim vStartTime As Object
        Dim custName As Object
        Dim custNO As Object
        Dim custTEL As Object
        Dim Cust As Object
        '
        wkOrderPID = psOrderPID                          '
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERH"
        vSQL = vSQL & " Where OrderPID = " & QuotStr(wkOrderPID, False)
        ' Only rows with a null OPDate are considered, so an order whose OPDate is already set is
        ' reported as unreadable and nothing prints.
        vSQL = vSQL & "   AND OPDate Is Null"
        rsT = goFC.Execute(vSQL, 0)
        If rsT.EOF Then
            ' 無法讀取點單資料 : Key In
            Call frmMsg.ShowMsg(_T("無法讀取點單資料", "") & wkOrderPID, "", False)
            GoTo Exit_Here
        End If

        '
        wk.AreaNo = rsT.Item("AreaNo")
        wk.CheckNo = rsT.Item("CheckNo")
        wk.CustTotal = rsT.Item("CustTotal")
        wk.OPDate = rsT.Item("OPDate")
        wk.OrderDate = rsT.Item("OrderDate")
        wk.OrderPID = rsT.Item("OrderPID")
        wk.TblName = rsT.Item("TblName")
        wk.TblNo = rsT.Item("TblNo")
        wk.TblSeq = rsT.Item("TblSeq")
        wk.UserID = rsT.Item("UserID")
        wk.AreaNo = rsT.Item("AreaNo")
        wk.Remark = rsT.Item("Remark") & ""
        wk.BillTime = rsT.Item("BillTime") & ""

        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERI"
        vSQL = vSQL & " Where OrderPID = " & QuotStr(psOrderPID, False)
        vSQL = vSQL & "   AND OPDate Is Null"
        If psOrderTime <> "" Then
            vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
        End If


        ' Example: AreaNo 95 or TblNo 0 keeps every service type, while AreaNo 12 with TblNo 5
        ' keeps only lines whose ServType is one of the three takeout or delivery labels. The same
        ' test is repeated in the grouped query and in the per-type count.
        If ValFS(wk.AreaNo) >= 90 Or ValFS(wk.TblNo) = 0 Then
            ' 外賣
        Else
            vSQL = vSQL & "   AND ServType in ( " & QuotStr(_T("外帶", ""), False) & ", " & QuotStr(_T("外賣", ""), False) & ", " & QuotStr(_T("外送", ""), False) & ") "
        End If

        vSQL = vSQL & "   ORDER BY ListNO"

        Console.WriteLine(vSQL)


        ' When "Y", the ungrouped query built above is replaced. Rows with the same item, price,
        ' caption, service type, KP type, user and remark are merged, with Qty and Amt summed, and
        ' they are ordered by StoreID, TypeNo and menu ItemNo instead of ListNO.
        If mvSortByType = "Y" Then
            vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
            vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
            vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
            vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(psOrderPID, False)
            vSQL = vSQL & "   AND i.OPDate Is Null"

            If ValFS(wk.AreaNo) >= 90 Or ValFS(wk.TblNo) = 0 Then
                ' 外賣

            Else
                vSQL = vSQL & "   AND ServType in ( " & QuotStr(_T("外帶", ""), False) & ", " & QuotStr(_T("外賣", ""), False) & ", " & QuotStr(_T("外送", ""), False) & ") "
            End If

            If psOrderTime <> "" Then
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
            End If

            vSQL = vSQL & " Group by i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
            vSQL = vSQL & " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
        End If

        rsD = goFC.Execute(vSQL, 0)
        ' When no lines match, the function returns False without sending anything to the printer,
        ' not even the reset.
        If rsD.EOF Then
            GoTo Exit_Here        '2009-08-26
        End If

        ' ESC @ clears any print modes left from earlier jobs; the half-second pause follows it
        ' before more bytes are sent.
        vStr = ESC & "@"            'Init
        EP_Put(psPackPrinter, llDev, vStr)
        Pause(0.5)
        DoEvents()

        vStr = ESC & "a" & Chr(0)   'LEFT
        EP_Put(psPackPrinter, llDev, vStr)

        ' ESC ! sets the mode for single-byte characters and FS ! the mode for double-byte
        ' characters; both stay enlarged for the title and table lines until they are reset below.
        vStr = ESC & "!0"
        EP_Put(psPackPrinter, llDev, vStr)
        vStr = FS & "!" & Chr(12)
        EP_Put(psPackPrinter, llDev, vStr)

        vStr = _T("  <打包單>   ", "")
        EP_Put(psPackPrinter, llDev, vStr & vbCrLf & vbCrLf)

        ' The " - TblSeq" suffix is left off when either msPrintNoSeqNo is "Y" or gvHideTimeMark
        ' is "P".
        If msPrintNoSeqNo = "Y" Or gvHideTimeMark = "P" Then
            vStr = "  " & wk.TblName
        Else
            vStr = "  " & wk.TblName & " - " & wk.TblSeq
        End If
        EP_Put(psPackPrinter, llDev, vStr & vbCrLf & vbCrLf)
        '
        If wk.BillTime <> "" Then
            vStr = "  " & "[" & wk.BillTime & "]"
            EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
        Else
            If wk.Remark <> "" Then
                vStr = "  " & "[" & wk.Remark & "]"
                EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
            End If
        End If

        vStr = ESC & "!" & Chr(0)   ' Normal CharSize(12*24)
        EP_Put(psPackPrinter, llDev, vStr)
        vStr = FS & "!" & Chr(0)    ' Normal Width
        EP_Put(psPackPrinter, llDev, vStr)
        '
        EP_Put(psPackPrinter, llDev, vbCrLf)

        Call EP_SetSpace(psPackPrinter, llDev)
        ' LeftFS keeps the first five characters, e.g. an OrderTime of "12:34:56" prints as
        ' "12:34".
        vStr = _T("點單時間:", "") & LeftFS(psOrderTime, 5)
        EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
        vStr = "----------------------------"
        EP_Put(psPackPrinter, llDev, vStr & vbCrLf)

        vDbFlag = GetSetting("AP7", "KP", "EscP_DH", "")
        ' When the EscP_DH setting is "Y", every item line prints enlarged until the mode reset
        ' after the loop.
        If vDbFlag = "Y" Then
            vStr = ESC & "!" & Chr(16)  'double High
            EP_Put(psPackPrinter, llDev, vStr)
            vStr = FS & "!" & Chr(08)   'double WIDTH
            EP_Put(psPackPrinter, llDev, vStr)
        End If

        wkSumAmt = 0
        wkCount = 0
        wkSumItemQty = 0
        While Not rsD.EOF
            wkListNo = ValFS(rsD.Item("ListNo") & "")
            wkItemName = rsD.Item("ItemName") & ""
            wkItemType = rsD.Item("ItemType") & ""
            wkQty = ValFS(rsD.Item("Qty") & "")
            wkAmt = ValFS(rsD.Item("Amt") & "")
            wkPriceCap = rsD.Item("PriceCap") & ""
            wkRemark = rsD.Item("Remark") & ""
            '
            wkCount = wkCount + 1
            '                                                             Added 2000-05-15
            ' One Item 總數 (除 A1, AX, T1, TX 之資料)
            Select Case wkItemType
                Case "S1", "SN"
                    wkSumItemQty = wkSumItemQty + wkQty
                Case "S2", "SX"
                    wkItemName = " -" & wkItemName
                    wkSumItemQty = wkSumItemQty + wkQty
                Case "A1", "AN"
                    wkItemName = " (" & wkItemName & ")"
                Case "T1", "TN"
                    wkItemName = " (" & wkItemName & ")"
                Case Else
                    wkSumItemQty = wkSumItemQty + wkQty
            End Select
            '---------------------------------------------------------
            wkDataCap = ""
            ' Example: "Noodle" with PriceCap "L" prints as "Noodle-L"; a bracketed row prints as
            ' " (Egg)-L".
            If wkPriceCap = "" Then
                wkDataCap = wkItemName
            Else
                wkDataCap = wkItemName & "-" & wkPriceCap & ""
            End If

            ' Both layouts give 26 characters, either 3 + 1 + 22 or 22 + 4, which stays inside the
            ' 28-dash separator width.
            If msKPAlertQty = "Y" Then
                vStr = FixLenRight((wkQty), 3)
                vStr = vStr & " " & FixLenLeft(wkDataCap, 22)
            Else
                vStr = wkDataCap
                vStr = FixLenLeft((vStr), 22)
                vStr = vStr & FixLenRight((wkQty), 4)
            End If
            EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
            '
            wkRemark = Replace(wkRemark, _T("外帶", ""), "")
            If wkRemark <> "" Then
                vStr = "    " & "*" & wkRemark
                EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
            End If

            ' The amounts of all rows, including the bracketed types left out of the count, go
            ' into the subtotal.
            wkSumAmt = wkSumAmt + wkAmt
            rsD.MoveNext()
        End While

        vStr = ESC & "!" & Chr(0) '標準字型
        EP_Put(psPackPrinter, llDev, vStr)
        vStr = FS & "!" & Chr(0)
        EP_Put(psPackPrinter, llDev, vStr)
        vStr = "----------------------------"
        EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
        '
        If gAmtFmt = "#,##0" Then
            If gvCalAmtMode = "2" Then
                wkSumAmt = Int(wkSumAmt + 0.5)
            Else
                wkSumAmt = Int(wkSumAmt)
            End If
        End If
        '
        vStr = ESC & "!" & " "      '8 Lines Per Inch with Expand (1/8英吋 放大1倍高度及寬度)
        EP_Put(psPackPrinter, llDev, vStr)
        vStr = FS & "!" & Chr(4)    'Width Magnify x 2
        EP_Put(psPackPrinter, llDev, vStr)
        '
        If mvPackSumKPTYPE = "Y" Then
            ' 總共幾份
            vSQL = " SELECT RefKPTYPE, sum(Qty) as SumQty "
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OrderPID = " & QuotStr(wkOrderPID, False)
            vSQL = vSQL & "   AND OPDate Is Null"
            If psOrderTime <> "" Then
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
            End If
            vSQL = vSQL & "   AND ItemType <> 'A1' "
            vSQL = vSQL & "   AND ItemType <> 'AN' "
            vSQL = vSQL & "   AND ItemType <> 'T1' "
            vSQL = vSQL & "   AND ItemType <> 'TN' "

            If ValFS(wk.AreaNo) >= 90 Or ValFS(wk.TblNo) = 0 Then
                ' 外賣

            Else
                vSQL = vSQL & "   AND ServType in ( " & QuotStr(_T("外帶", ""), False) & " , " & QuotStr(_T("外賣", ""), False) & " , " & QuotStr(_T("外送", ""), False) & " )"
            End If
            vSQL = vSQL & "  Group By RefKPTYPE "
            rsD = goFC.Execute(vSQL, 0)
            wkRefKPName = ""
            lsKPtypeName = ""
            While Not rsD.EOF
                wkRefKPName = rsD.Item("RefKPType") & ""
                wkSumItemQty = ValFS(rsD.Item("SumQTy") & "")
                ' When no KPTYPE description is found, the raw type code followed by the
                ' department word is printed instead.
                If Not GetCodeDscp("KPTYPE", wkRefKPName, lsKPtypeName, "", Nothing) Then
                    lsKPtypeName = wkRefKPName & _T("部門", "")
                End If
                vStr = "  " & lsKPtypeName & " : " & wkSumItemQty & _T("份", "")
                EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
                rsD.MoveNext()
            End While
        Else
            ' Otherwise, the count accumulated in the item loop is printed.
            vStr = _T("  <共", "") & " " & wkSumItemQty & _T("份>", "")
            EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
        End If

        vStr = ESC & "!" & Chr(0)
        EP_Put(psPackPrinter, llDev, vStr)
        vStr = FS & "!" & Chr(0)
        EP_Put(psPackPrinter, llDev, vStr)

        vStr = ESC & "3F"            ' 1/8 Inch line spacing
        EP_Put(psPackPrinter, llDev, vStr)

        '打印點單總金額
        If msPrintOrderTotal = "Y" Then
            vStr = ESC & "!0"
            EP_Put(psPackPrinter, llDev, vStr)
            vStr = FS & "!" & Chr(12)
            EP_Put(psPackPrinter, llDev, vStr)
            vStr = FixLenRight(_T("小計:", "") & FormatFS(wkSumAmt, gAmtFmt) & _T("元", ""), PASSTHROUGH)
            EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
            vStr = ESC & "!" & Chr(0) '標準字型
            EP_Put(psPackPrinter, llDev, vStr)
            vStr = FS & "!" & Chr(0)
            EP_Put(psPackPrinter, llDev, vStr)
        End If

        vStr = ""
        EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
        vStr = ESC & "3d"            ' feed 5 dot lines
        EP_Put(psPackPrinter, llDev, vStr)
        '
        vStartTime = ""

        ' vDbFlag is forced to "Y" here, so whether the customer block prints depends only on the
        ' area and table-name test.
        vDbFlag = "Y"
        If vDbFlag = "Y" Then              ' 收到出[打包單/預印單] 時需要列印客戶資料
            ' AreaNo 90 keeps all service types in the item queries but gets no customer block
            ' here; the block needs AreaNo 91 or above, or a TblName that starts with the delivery
            ' word.
            If ValFS(wk.AreaNo) >= 91 Or LeftFS(wk.TblName, 2) = _T("外送", "") Then ' AreaNo 分列外賣區
                ' These defaults print a blank address template to fill in by hand when no Cust
                ' row is found.
                custTEL = ""
                Cust = _T(" _______ 路/街", "") & vbCrLf
                custNO = _T("              號", "") & vbCrLf & _
                         _T("               樓", "")
                custName = ""

                ' At AreaNo 91 and above, the customer is looked up by name equal to the table
                ' name, and the phone falls back to Mobile when Tel1 is empty. Otherwise the
                ' lookup uses CustNo from the order Remark, and the phone line carries the CustNO
                ' column.
                If ValFS(wk.AreaNo) >= 91 Then
                    vSQL = "Select Tel1 , Mobile , BillAddr1 , BillAddr2, Remark1 From Cust "
                    vSQL = vSQL & " Where CustName = " & QuotStr(wk.TblName, False)
                    rsD = goFC.Execute(vSQL, 0)
                    ' When several customers share the name, only the first row returned is used.
                    If Not rsD.EOF Then
                        custName = wk.TblName
                        custTEL = rsD.Item("Tel1") & ""
                        If custTEL = "" Then
                            custTEL = rsD.Item("Mobile") & ""
                        End If

                        Cust = rsD.Item("BillAddr1") & ""
                        custNO = rsD.Item("BillAddr2") & ""
                        'Remark 會重疊
                        vStartTime = rsD.Item("Remark1") & ""
                    End If
                Else
                    vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                    vSQL = vSQL & " Where CustNo = " & QuotStr(wk.Remark, False)
                    rsD = goFC.Execute(vSQL, 0)
                    If Not rsD.EOF Then
                        custName = rsD.Item("CustName") & ""
                        custTEL = rsD.Item("CustNO") & ""
                        Cust = rsD.Item("BillAddr1") & ""
                        custNO = rsD.Item("BillAddr2") & ""
                        'Remark 會重疊
                        vStartTime = rsD.Item("Remark1") & ""
                    End If
                End If

                vStr = ESC & "!" & " "      '8 Lines Per Inch with Expand (1/8英吋 放大1倍高度及寬度)
                EP_Put(psPackPrinter, llDev, vStr)
                vStr = FS & "!" & Chr(4)    'Width Magnify x 2
                EP_Put(psPackPrinter, llDev, vStr)

                vStr = _T("客戶：", "") & custName
                EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
                vStr = _T("電話：", "") & custTEL
                EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
                vStr = _T("地址：", "") & Cust & " " & custNO
                EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
                vStr = _T("備註：", "") & vStartTime     'Moved betw 地址 & Time
                EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
                '
                vStr = ESC & "!" & Chr(0)
                EP_Put(psPackPrinter, llDev, vStr)
                vStr = FS & "!" & Chr(0)
                EP_Put(psPackPrinter, llDev, vStr)
            End If
        End If

        ' The two footer lines print only when the module-level remark texts are nonempty.
        If mvPrintPackRemark1 <> "" Then
            vStr = " " & mvPrintPackRemark1
            EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
        End If

        If mvPrintPackRemark2 <> "" Then
            vStr = " " & mvPrintPackRemark2
            EP_Put(psPackPrinter, llDev, vStr & vbCrLf)
        End If

        ' The date printed is the current date at print time, not the order date.
        vStr = FormatFS((Today()), gCalendar)
        EP_Put(psPackPrinter, llDev, vStr & vbCrLf)

        ' GS V asks the printer to cut; True is set only after this command has been sent.
        vStr = GS & "V" & Chr(1)      ' Cut Paper
        EP_Put(psPackPrinter, llDev, vStr)
        DoEvents()
        PrintPack58mm = True
Exit_Here:

        ' On Error Resume Next stops a failing close from re-entering Err_Handler; EP_Close runs
        ' after success, early exits and errors alike.
        On Error Resume Next
        Call EP_Close(psPackPrinter, llDev)
        Exit Function

Err_Handler:
        ' The error is logged under this function's name, then control jumps to Exit_Here, so the
        ' printer is closed and the function returns False; the Resume Next after the jump is
        ' never reached.
        ErrorSave("frmTM88_PrintPack58mm", "")
        GoTo Exit_Here
        Resume Next
    End Function


#End Region

End Class
