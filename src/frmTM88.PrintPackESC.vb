' Prints a packing ticket for one open order to a receipt printer by sending ESC/POS command
' strings and text through EP_Put. PrintPackESC opens the printer, loads the order header, and
' queries the order lines, grouped by item when mvSortByType is "Y". It then prints a header, one
' line per item, and a portion count (overall or per KPTYPE). An optional subtotal, a customer
' block for delivery orders and footer lines follow. Every path ends at PrintPackESC_exit, which
' closes the printer handle. Option Compare Text makes string tests here case-insensitive, so a
' setting of "y" passes the = "Y" checks.
Option Compare Text

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the whole ticket was sent; a failed open, a missing header, an empty
    ''' line query or any runtime error leaves it False.
    ''' </summary>
    Function PrintPackESC(ByVal psOrderPID As String, _
                       ByVal psOrderTime As String, _
                       ByVal psPackPrinter As String) As Boolean
        ' Any runtime error jumps to PrintPackESC_Err, which logs it and resumes at the exit label
        ' so the printer is still closed.
        On Error GoTo PrintPackESC_Err
        Dim hPrinter As IntPtr
        Dim vMsg As String
        Dim rs As FitsRS
        Dim mvOrderHSave As ORDERH
        Dim value As String
        Dim value1 As String

        PrintPackESC = False
        If EP_Open(psPackPrinter, hPrinter, 9600, 0) = False Then
            vMsg = _T("無法連接出單機", "") & ":" & psPackPrinter
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo PrintPackESC_exit
        End If

        ' mvBELL_FLAG is True when the NoBell setting is "Y" or the target printer is named
        ' "CPrinter", and False otherwise.
        If GetSetting("AP7", "KP", "NoBell", "") = "Y" Then
            mvBELL_FLAG = True
        Else
            If psPackPrinter = "CPrinter" Then
                mvBELL_FLAG = True
            Else
                mvBELL_FLAG = False
            End If
        End If

        ' DoEvents lets the form process pending messages before the database queries run.
        DoEvents()

        mvOrderHSave = New ORDERH

        With mvOrderHSave
            ' Only header rows whose OPDate is still null qualify. If none exists, the user is
            ' shown a message and the function returns False without printing.
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERH"
            vSQL = vSQL & " Where OrderPID = " & QuotStr(psOrderPID, False)
            vSQL = vSQL & "   AND OPDate Is Null"

            rs = goFC.Execute(vSQL, 0)

            If rs.EOF Then
                vMsg = _T("無法讀取點單資料", "") & psOrderPID
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo PrintPackESC_exit
            End If

            .AreaNo = rs.Value("AreaNo")
            .CheckNo = rs.Value("CheckNo")
            .CustTotal = rs.Value("CustTotal")
            .OPDate = rs.Value("OPDate")
            .OrderDate = rs.Value("OrderDate")
            .OrderPID = rs.Value("OrderPID")
            .TblName = rs.Value("TblName")
            .TblNo = rs.Value("TblNo")
            .TblSeq = rs.Value("TblSeq")
            .UserID = rs.Value("UserID")
            .AreaNo = rs.Value("AreaNo")
            .Remark = rs.Value("Remark") & ""

            .BillTime = rs.Value("BillTime") & ""

            ' 點單明細

            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OrderPID = " & QuotStr(psOrderPID, False)
            vSQL = vSQL & "   AND OPDate Is Null"
            ' An empty psOrderTime leaves out the time filter, so lines from every order round are
            ' printed.
            If psOrderTime <> "" Then
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
            End If

            ' Orders in area 90 or above, or with table number 0, print every line. For other
            ' orders, e.g. area 5 at table 12, only lines whose ServType is one of the three
            ' takeaway/delivery labels are printed.
            If ValFS(.AreaNo) >= 90 Or ValFS(.TblNo) = 0 Then
            Else
                vSQL = vSQL & "   AND ServType in ( " & QuotStr(_T("外帶", ""), False) & ", " & QuotStr(_T("外賣", ""), False) & ", " & QuotStr(_T("外送", ""), False) & ") "
            End If
            ' This ORDERI query is the one executed below unless mvSortByType is "Y", which
            ' replaces vSQL.
            vSQL = vSQL & "   ORDER BY ListNO"

            Console.WriteLine(vSQL)

        End With

        ' The grouped query merges identical lines and sums Qty and Amt. Two rows of the same item
        ' with the same remark, qty 1 and qty 2, print as one line of qty 3. It is ordered by
        ' store, type and the ItemNo joined from MenuItem on TypeNo and ItemName.
        If mvSortByType = "Y" Then
            vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
            vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
            vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
            vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(psOrderPID, False)
            vSQL = vSQL & "   AND i.OPDate Is Null"
            If ValFS(mvOrderHSave.AreaNo) >= 90 Or ValFS(mvOrderHSave.TblNo) = 0 Then
            Else
                vSQL = vSQL & "   AND ServType in ( " & QuotStr(_T("外帶", ""), False) & ", " & QuotStr(_T("外賣", ""), False) & ", " & QuotStr(_T("外送", ""), False) & ") "
            End If
            If psOrderTime <> "" Then
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
            End If

            vSQL = vSQL & " Group by i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
            vSQL = vSQL & " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"

        End If

        ' An empty result exits before any printing, so the printer is opened and closed without
        ' output.
        rs = goFC.Execute(vSQL, 0)

        If rs.EOF = True Then
            GoTo PrintPackESC_exit
        End If

        ' Re-Set
        value = ESC & "@" : EP_Put(psPackPrinter, hPrinter, value)
        ' A short Pause follows the reset before any further command is sent.
        Pause(0.5) : DoEvents()

        value = ESC & "a" & Chr(0) : EP_Put(psPackPrinter, hPrinter, value)
        ' Chr Size
        value = ESC & "!" & Chr(48) : EP_Put(psPackPrinter, hPrinter, value)

        ' Each size change is sent as an ESC command and an FS command together. The header is
        ' enlarged, and the pair with Chr(0) at the end of the header restores the base size.
        value = FS & "!" & Chr(12) : EP_Put(psPackPrinter, hPrinter, value)

        ' item Head
        value = _T("  <打包單>   ", "") : EP_Put(psPackPrinter, hPrinter, value & vbCrLf & vbCrLf)

        ' The " - TblSeq" suffix is left off when msPrintNoSeqNo is "Y" or gvHideTimeMark is "P".
        ' Otherwise table "A3" with sequence 2 prints as "  A3 - 2".
        If msPrintNoSeqNo = "Y" Or gvHideTimeMark = "P" Then
            value = "  " & mvOrderHSave.TblName
        Else
            value = "  " & mvOrderHSave.TblName & " - " & CStr(mvOrderHSave.TblSeq)
        End If

        EP_Put(psPackPrinter, hPrinter, value & vbCrLf & vbCrLf)

        ' At most one bracketed line prints: BillTime when it is set, otherwise the header Remark
        ' if it is not empty.
        If mvOrderHSave.BillTime <> "" Then
            value = "  " & "[" & mvOrderHSave.BillTime & "]" : EP_Put(psPackPrinter, hPrinter, value & vbCrLf)
        Else
            If mvOrderHSave.Remark <> "" Then
                value = "  " & "[" & mvOrderHSave.Remark & "]" : EP_Put(psPackPrinter, hPrinter, value & vbCrLf)
            End If
        End If

        value = ESC & "!" & Chr(0) : EP_Put(psPackPrinter, hPrinter, value)
        value = FS & "!" & Chr(0) : EP_Put(psPackPrinter, hPrinter, value)

        EP_Put(psPackPrinter, hPrinter, vbCrLf)

        EP_SetSpace(psPackPrinter, hPrinter)

        ' Only the leading five characters of psOrderTime, as returned by LeftFS, are printed.
        value = _T("點單時間:", "") & LeftFS(psOrderTime, 5)
        EP_Put(psPackPrinter, hPrinter, value & vbCrLf)

        value = "---------------------------------------"
        EP_Put(psPackPrinter, hPrinter, value & vbCrLf)

        ' With EscP_DH set to "Y", an extra size is applied to the item lines only; it is undone
        ' right after the loop.
        value1 = GetSetting("AP7", "KP", "EscP_DH", "")
        If value1 = "Y" Then
            value = ESC & "!" & Chr(16) : EP_Put(psPackPrinter, hPrinter, value)
            value = FS & "!" & Chr(8) : EP_Put(psPackPrinter, hPrinter, value)
        End If

        Dim vDspItemCnt As Object
        Dim vDspQty, vDspAmount As Object
        Dim vItemName, vItemType As Object
        Dim vOrigItemName As Object
        Dim vItemNo, vPriceCap As Object
        Dim vDspRemark As Object
        Dim vKitchenNote As Object
        Dim vQty, vAmt As Object

        vDspQty = 0
        vDspItemCnt = 0
        vDspAmount = 0

        ' vDspAmount counts portions and vDspQty accumulates money (Amt), despite the names.
        Do While Not rs.EOF
            vItemNo = ValFS(rs.Value("ListNo") & "")
            vItemName = rs.Value("ItemName") & ""
            vItemType = rs.Value("ItemType") & ""
            vQty = ValFS(rs.Value("Qty") & "")
            vAmt = ValFS(rs.Value("Amt") & "")
            vPriceCap = rs.Value("PriceCap") & ""
            vDspRemark = rs.Value("Remark") & ""

            vDspItemCnt = vDspItemCnt + 1
            ' Add-on (A1/AN) and T1/TN lines are wrapped in parentheses and not counted. S2/SX
            ' lines get a " -" prefix and are counted. For example, S1 qty 2, S2 qty 2 and A1 qty
            ' 1 give vDspAmount 4.
            Select Case vItemType
                Case "S1", "SN"
                    vDspAmount = vDspAmount + vQty
                Case "S2", "SX"
                    vItemName = " -" & vItemName
                    vDspAmount = vDspAmount + vQty
                Case "A1", "AN"
                    vItemName = " (" & vItemName & ")"
                Case "T1", "TN"
                    vItemName = " (" & vItemName & ")"
                Case Else
                    vDspAmount = vDspAmount + vQty
            End Select

            vOrigItemName = ""
            ' A non-empty PriceCap is appended after a dash, so "Tea" with cap "L" prints as
            ' "Tea-L".
            If vPriceCap = "" Then
                vOrigItemName = vItemName
            Else
                vOrigItemName = vItemName & "-" & vPriceCap & ""
            End If

            ' msKPAlertQty "Y" puts the quantity first (width 3) before the 35-wide name.
            ' Otherwise the name comes first and the quantity follows in width 4.
            If msKPAlertQty = "Y" Then
                value = FixLenRight(vQty, 3)
                value = value & " " & FixLenLeft(vOrigItemName, 35)
            Else
                value = vOrigItemName
                value = FixLenLeft(value, 35)
                value = value & FixLenRight(vQty, 4)
            End If

            EP_Put(psPackPrinter, hPrinter, value & vbCrLf)

            ' Remark
            vKitchenNote = Replace(vDspRemark, _T("外帶", ""), "")
            If vKitchenNote <> "" Then
                value = "    *" & vKitchenNote : EP_Put(psPackPrinter, hPrinter, value & vbCrLf)
            End If

            vDspQty = vDspQty + vAmt

            rs.MoveNext()
        Loop

        value = ESC & "!" & Chr(0) : EP_Put(psPackPrinter, hPrinter, value)
        value = FS & "!" & Chr(0) : EP_Put(psPackPrinter, hPrinter, value)

        value = "---------------------------------------"
        EP_Put(psPackPrinter, hPrinter, value & vbCrLf)

        ' With format "#,##0", mode "2" rounds half up (123.5 becomes 124), while any other mode
        ' truncates (123.9 becomes 123).
        If gAmtFmt = "#,##0" Then
            If gvCalAmtMode = "2" Then
                vDspQty = Int(vDspQty + 0.5)
            Else
                vDspQty = Int(vDspQty)
            End If
        End If

        value = ESC & "! " : EP_Put(psPackPrinter, hPrinter, value)
        value = FS & "!" & Chr(4) : EP_Put(psPackPrinter, hPrinter, value)

        ' The per-KPTYPE summary leaves out A1/AN/T1/TN lines, matching what the item loop counts.
        ' It applies the same order-time and service-type filters and reuses vDspAmount for each
        ' group's quantity.
        If mvPackSumKPTYPE = "Y" Then
            vSQL = " SELECT RefKPTYPE, sum(Qty) as SumQty "
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OrderPID = " & QuotStr(psOrderPID, False)
            vSQL = vSQL & "   AND OPDate Is Null"
            If psOrderTime <> "" Then
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
            End If
            vSQL = vSQL & "   AND ItemType <> 'A1' "
            vSQL = vSQL & "   AND ItemType <> 'AN' "
            vSQL = vSQL & "   AND ItemType <> 'T1' "
            vSQL = vSQL & "   AND ItemType <> 'TN' "

            If ValFS(mvOrderHSave.AreaNo) >= 90 Or ValFS(mvOrderHSave.TblNo) = 0 Then
            Else
                vSQL = vSQL & "   AND ServType in ( " & QuotStr(_T("外帶", ""), False) & " , " & QuotStr(_T("外賣", ""), False) & " , " & QuotStr(_T("外送", ""), False) & " )"
            End If

            vSQL = vSQL & "  Group By RefKPTYPE "

            rs = goFC.Execute(vSQL, 0)
            Dim lsKPTYPE As String
            Dim lsKPTNAME As String
            lsKPTYPE = ""
            lsKPTNAME = ""


            Do While Not rs.EOF

                lsKPTYPE = rs.Value("RefKPType") & ""
                vDspAmount = ValFS(rs.Value("SumQTy") & "")

                ' When no KPTYPE description is found, the code itself is shown with the
                ' department suffix.
                If GetCodeDscp("KPTYPE", lsKPTYPE, lsKPTNAME, "", Nothing) = False Then
                    lsKPTNAME = lsKPTYPE & _T("部門", "")
                End If

                value = "  " & lsKPTNAME & " : " & CStr(vDspAmount) & _T("份", "")

                EP_Put(psPackPrinter, hPrinter, value & vbCrLf)

                rs.MoveNext()
            Loop

        Else
            ' Without the per-type summary, the single total is the portion count built in the
            ' item loop.
            value = _T("  <共", "") & " " & vDspAmount & _T("份>", "")

            EP_Put(psPackPrinter, hPrinter, value & vbCrLf)
        End If

        value = ESC & "!" & Chr(0) : EP_Put(psPackPrinter, hPrinter, value)
        value = FS & "!" & Chr(0) : EP_Put(psPackPrinter, hPrinter, value)

        ' A line-spacing command is sent before the subtotal block, and a different spacing before
        ' the customer block below.
        value = ESC & "3" & Chr(70) : EP_Put(psPackPrinter, hPrinter, value)

        If msPrintOrderTotal = "Y" Then
            value = ESC & "!" & Chr(48) : EP_Put(psPackPrinter, hPrinter, value)
            value = FS & "!" & Chr(12) : EP_Put(psPackPrinter, hPrinter, value)

            ' The subtotal is vDspQty (the summed Amt, rounded above) formatted with gAmtFmt and
            ' padded by FixLenRight using PASSTHROUGH.
            value = _T("小計:", "") & FormatFS(vDspQty, gAmtFmt) & _T("元", "")
            value = FixLenRight(value, PASSTHROUGH)
            EP_Put(psPackPrinter, hPrinter, value & vbCrLf)

            value = ESC & "!" & Chr(0) : EP_Put(psPackPrinter, hPrinter, value)
            value = FS & "!" & Chr(0) : EP_Put(psPackPrinter, hPrinter, value)
        End If

        value = "" : EP_Put(psPackPrinter, hPrinter, value & vbCrLf)
        value = ESC & "3" & Chr(100) : EP_Put(psPackPrinter, hPrinter, value)

        Dim vTagOrderNotes As Object
        Dim vSalutation As Object
        Dim vTelMob, vFloor, vTelNO As Object
        Dim vNeedDelivery As String
        vTagOrderNotes = ""
        vNeedDelivery = "Y"

        If vNeedDelivery = "Y" Then
            ' The customer block prints for areas 91 and up, or for tables whose name starts with
            ' the delivery label. Area 90 prints all lines above but gets no block unless its name
            ' has that prefix.
            If ValFS(mvOrderHSave.AreaNo) >= 91 Or LeftFS(mvOrderHSave.TblName, 2) = _T("外送", "") Then

                ' These defaults print blank street, number and floor lines when no customer
                ' record is found.
                vTelNO = ""
                vTelMob = _T(" _______ 路/街", "") & vbCrLf
                vFloor = _T("              號", "") & vbCrLf & _T("               樓", "")
                vSalutation = ""

                ' For areas 91 and up, the customer is matched by name to TblName, and the phone
                ' falls back from Tel1 to Mobile.
                If ValFS(mvOrderHSave.AreaNo) >= 91 Then

                    vSQL = "Select Tel1 , Mobile , BillAddr1 , BillAddr2, Remark1 From Cust "
                    vSQL = vSQL & " Where CustName = " & QuotStr(mvOrderHSave.TblName, False)

                    rs = goFC.Execute(vSQL, 0)

                    If rs.EOF = False Then
                        vSalutation = mvOrderHSave.TblName
                        vTelNO = rs.Value("Tel1") & ""
                        If vTelNO = "" Then
                            vTelNO = rs.Value("Mobile") & ""
                        End If

                        vTelMob = rs.Value("BillAddr1") & ""
                        vFloor = rs.Value("BillAddr2") & ""
                        vTagOrderNotes = rs.Value("Remark1") & ""
                    End If
                Else
                    ' Read Quick Name
                    vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                    ' Otherwise the header Remark is used as the customer number, and CustNO fills
                    ' the phone line.
                    vSQL = vSQL & " Where CustNo = " & QuotStr(mvOrderHSave.Remark, False)

                    rs = goFC.Execute(vSQL, 0)

                    If rs.EOF = False Then
                        vSalutation = rs.Value("CustName") & ""
                        vTelNO = rs.Value("CustNO") & ""

                        vTelMob = rs.Value("BillAddr1") & ""
                        vFloor = rs.Value("BillAddr2") & ""
                        vTagOrderNotes = rs.Value("Remark1") & ""
                    End If
                End If


                value = ESC & "! " : EP_Put(psPackPrinter, hPrinter, value)
                value = FS & "!" & Chr(4) : EP_Put(psPackPrinter, hPrinter, value)

                value = _T("客戶：", "") & vSalutation : EP_Put(psPackPrinter, hPrinter, value & vbCrLf)
                value = _T("電話：", "") & vTelNO : EP_Put(psPackPrinter, hPrinter, value & vbCrLf)
                value = _T("地址：", "") & vTelMob & " " & vFloor : EP_Put(psPackPrinter, hPrinter, value & vbCrLf)
                value = _T("備註：", "") & vTagOrderNotes : EP_Put(psPackPrinter, hPrinter, value & vbCrLf)

                value = ESC & "!" & Chr(0) : EP_Put(psPackPrinter, hPrinter, value)
                value = FS & "!" & Chr(0) : EP_Put(psPackPrinter, hPrinter, value)
            End If

        End If

        ' Two fixed footer lines, each printed only when set.
        If mvPrintPackRemark1 <> "" Then
            value = " " & mvPrintPackRemark1 : EP_Put(psPackPrinter, hPrinter, value & vbCrLf)
        End If
        If mvPrintPackRemark2 <> "" Then
            value = " " & mvPrintPackRemark2 : EP_Put(psPackPrinter, hPrinter, value & vbCrLf)
        End If

        ' Today's date is formatted with gCalendar; the command after it closes the ticket output.
        value = FormatFS(CStr(Date.Today), gCalendar) : EP_Put(psPackPrinter, hPrinter, value & vbCrLf)
        value = GS & "V" & Chr(1) : EP_Put(psPackPrinter, hPrinter, value)
        DoEvents()
        PrintPackESC = True

' Reached on success, on early exits and after errors. On Error Resume Next keeps EP_Close from
' re-entering the handler, including when EP_Open had failed.
PrintPackESC_exit:
        On Error Resume Next
        EP_Close(psPackPrinter, hPrinter)

        Exit Function
PrintPackESC_Err:
        ' The error is logged under the "frmTM88_PrintPackESC" key, and control resumes at the
        ' exit label with the result still False.
        ErrorSave("frmTM88_PrintPackESC", "")
        Resume PrintPackESC_exit
    End Function
End Class
