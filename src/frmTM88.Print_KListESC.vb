' Prints one order's ticket to an ESC/POS receipt printer. Print_KListESC opens the port, reads
' the ORDERH header and the matching ORDERI lines through goFC, then sends formatting commands and
' text with EP_Put, and finishes with a paper cut. The line query depends on mvSortByType,
' pbKPTypeB and whether an order time is given, and the header supplies BillTime for the printed
' order number. Every exit, including errors routed through EH, passes through E9, which closes
' the port. Option Compare Text makes string tests such as the Select Case on item types
' case-insensitive.
Option Compare Text
Imports System
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports C1.Win.C1FlexGrid
Imports System.Drawing
Imports System.Text.RegularExpressions

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    '-----------------------------------------------
    Function Print_KListESC(pvOrderPID As String, _
                            pvOrderTime As String, pvKPortPrinter As String, _
                            Optional pbKPTypeB As Boolean = False, Optional poFC As FitsConnection = Nothing) _
                      As Boolean
        Dim vHandle As IntPtr
        Dim vMsg As String = ""
        Dim vCmd As String
        Dim vKPEscp_DH As String = ""
        Dim vOrderh As FitsRS
        Dim vOrderi As FitsRS
        Dim vDBRs As FitsRS
        Dim vRecTotal As Integer
        Dim vsTime As String
        Dim vItemType As Object
        Dim vItemName As Object
        Dim vQty As Decimal
        Dim vAmt As Decimal
        Dim vTotalAmt As Decimal
        Dim vTmp_Qty As Decimal
        Dim vListNo As Object
        Dim vPriceCap As String
        Dim vRemark As String

        '---
        On Error GoTo EH
        ' The result stays False unless the run reaches the cut command, so every GoTo E9 and
        ' every trapped error reports failure to the caller.
        Print_KListESC = False
        '---------------
        'open port  (usb:\\device\printername)
        '------------------------------------------------
        If EP_Open(pvKPortPrinter, vHandle, 9600, 0) = False Then
            ' The message names the port that could not be opened, and the jump to E9 still runs
            ' EP_Close on the handle.
            vMsg = _T("無法連接出單機", "") & ":" & pvKPortPrinter
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo E9
        End If
        '----
        If GetSetting("AP7", "KP", "NoBell") = "Y" Then
            ' mvBELL_FLAG is True when the NoBell setting is "Y" or the port is named "CPrinter".
            ' Under Option Compare Text that name match ignores case.
            mvBELL_FLAG = True
        Else
            If pvKPortPrinter = "CPrinter" Then
                mvBELL_FLAG = True
            Else
                mvBELL_FLAG = False
            End If
        End If
        DoEvents()
        Dim poOrderh As New ORDERH
        '---------------------------------------------------------
        ' read Orderh
        '---------------------------------------------------------
        vSQL = " SELECT *"
        vSQL += " From ORDERH"
        vSQL += " Where OrderPID = " & QuotStr(pvOrderPID, False)
        vSQL += "   And ( OPDate Is Null"
        vSQL += "    or OPDate = " & goFC.QuotDate(gOPDate) & ")"

        ' The header must match OrderPID and either have no OPDate or match gOPDate. Only the
        ' current row is read, and EOF means no header, which stops the print with a message.
        vOrderh = goFC.ExecuteSet(vSQL)

        If vOrderh.EOF Then
            vMsg = _T("無法讀取點單資料", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo E9
        End If

        With poOrderh
            .AreaNo = vOrderh.Item("AreaNo")
            .CheckNo = vOrderh.Item("CheckNo")
            .CustTotal = vOrderh.Item("CustTotal")
            .OPDate = vOrderh.Item("OPDate")
            .OrderDate = vOrderh.Item("OrderDate")
            .OrderPID = vOrderh.Item("OrderPID")
            .TblName = vOrderh.Item("TblName")
            .TblNo = vOrderh.Item("TblNo")
            .TblSeq = vOrderh.Item("TblSeq")
            .UserID = vOrderh.Item("UserID")

            .AreaNo = vOrderh.Item("AreaNo")
            ' Appending "" turns a null BillTime into an empty string, which the order-number
            ' logic below tests.
            .BillTime = vOrderh.Item("BillTime") & ""

        End With
        '==================================
        ' Get order data
        '==================================
        vSQL = " SELECT *"
        vSQL += " From ORDERI"
        vSQL += " Where ( OPDate Is Null"
        vSQL += "    or OPDate = " & goFC.QuotDate(gOPDate) & ")"
        vSQL += "   AND OrderPID = " & QuotStr(pvOrderPID, False)
        ' A normal ticket takes lines whose RefKPType starts with K or equals AK. A B ticket takes
        ' those starting with B.
        If pbKPTypeB = False Then
            vSQL += "   AND ( RefKPType like 'K%' "
            vSQL += "     OR RefKPType = 'AK' ) "
        Else
            vSQL += "   AND RefKPType like 'B%'  "
        End If
        ' Rows whose KPort equals the translated marker text are left out, and so are item names
        ' beginning with "^".
        vSQL += "   AND KPort <>  " & QuotStr(_T("補單", ""), False)
        vSQL += "   AND not ( ItemName like '^%' ) "
        ' With no order time, every batch of the order prints, sorted by FileDate and then ListNo.
        ' Otherwise only rows with that exact OrderTime print.
        If pvOrderTime = "" Then
            vSQL += "   ORDER BY FileDate, ListNo "
        Else
            vSQL += "   AND OrderTime = " & QuotStr(pvOrderTime, False)
            vSQL += "   ORDER BY ListNO"
        End If


        ' "Y" replaces the query with a grouped one. Lines that agree on type, store, menu ItemNo,
        ' name, price, price cap, service type, user and remark merge into one row, with Qty and
        ' Amt summed. For example, two identical rows with Qty 1 and 2 print once with Qty 3.
        If mvSortByType = "Y" Then
            vSQL = "Select i.TypeNo, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
            vSQL += " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
            vSQL += " From ORDERI i Left Join MenuItem mi "
            vSQL += "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL += " WHERE i.OrderPID = " & QuotStr(pvOrderPID, False)
            vSQL += "   And ( i.OPDate Is Null"
            vSQL += "    or i.OPDate = " & goFC.QuotDate(gOPDate) & ")"
            vSQL += "   AND i.KPort <>  " & QuotStr(_T("補單", ""), False)
            vSQL += "   AND NOT ( i.ItemName like '^%' ) "
            If pbKPTypeB = False Then
                vSQL += "   AND ( i.RefKPType like 'K%' "
                vSQL += "     OR i.RefKPType = 'AK' ) "
            Else
                ' In the grouped and "T" queries, a B ticket needs RefKPType to equal exactly 'B',
                ' not just start with B.
                vSQL += "   AND i.RefKPType = 'B'  "
            End If

            If pvOrderTime = "" Then
            Else
                vSQL += "   AND i.OrderTime = " & QuotStr(pvOrderTime, False)
            End If
            vSQL += " Group by i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
            vSQL += " Order By i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"

        Else
            ' "T" keeps one row per line, ordered by TypeNo then ListNo. Any other mvSortByType
            ' value keeps the first query built above.
            If mvSortByType = "T" Then
                vSQL = "Select i.* "
                vSQL += " From ORDERI i  "
                vSQL += " WHERE i.OrderPID = " & QuotStr(pvOrderPID, False)
                vSQL += "   And ( i.OPDate Is Null"
                vSQL += "    or i.OPDate = " & goFC.QuotDate(gOPDate) & ")"
                vSQL += "   AND i.KPort <>  " & QuotStr(_T("補單", ""), False)
                vSQL += "   AND NOT ( i.ItemName like '^%' ) "
                If pbKPTypeB = False Then
                    vSQL += "   AND ( i.RefKPType like 'K%' "
                    vSQL += "     OR i.RefKPType = 'AK' ) "
                Else
                    vSQL += "   AND i.RefKPType = 'B'  "
                End If

                If pvOrderTime = "" Then
                Else
                    vSQL += "   AND i.OrderTime = " & QuotStr(pvOrderTime, False)
                End If
                vSQL += " Order By i.TypeNo, i.ListNo"

            End If
        End If
        vOrderi = goFC.ExecuteSet(vSQL)

        ' When no lines match, nothing is printed and no message is shown. The function returns
        ' False through E9.
        If vOrderi.EOF Then
            GoTo E9
        End If

        '=================================
        ' Print 
        '=================================
        'restart printer
        vCmd = ESC & "@" '27 64 
        ' ESC @ resets the printer. The half-second pause lets the reset settle before more
        ' commands are sent.
        EP_Put(pvKPortPrinter, vHandle, vCmd)
        Pause(0.5)
        DoEvents()
        '---
        'align left
        vCmd = ESC & "a" & Chr(0)  '27 97 0
        EP_Put(pvKPortPrinter, vHandle, vCmd)
        '---------------------
        'print out header
        '-----------------

        '--------------------------
        ' Print title
        '--------------------------

        'Print name 

        Dim vOrderPID As Object
        ' With gvHideCheckNo "Y", the printed number is BillTime (or the order time when BillTime
        ' is empty) formatted with the hhmm pattern, followed by the last character of the order
        ' PID.
        If gvHideCheckNo = "Y" Then
            If poOrderh.BillTime = "" Then
                vOrderPID = FormatFS(pvOrderTime, "hhmm") & RightFS(pvOrderPID, 1)
            Else
                vOrderPID = FormatFS(poOrderh.BillTime, "hhmm") & RightFS(pvOrderPID, 1)

            End If
        Else
            vOrderPID = pvOrderPID
        End If

        ' ESC ! 48 and FS ! 12 select double width and double height for single-byte and two-byte
        ' characters. This large mode covers the title and order number, and it is reset to 0
        ' afterwards.
        vCmd = ESC & "!" & Chr(48)  '27 33 48
        EP_Put(pvKPortPrinter, vHandle, vCmd)
        vCmd = FS & "!" & Chr(12)  '28 33 12
        EP_Put(pvKPortPrinter, vHandle, vCmd)
        vCmd = " "
        EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10) & Chr(13) & Chr(10))

        If pbKPTypeB = False Then
            vCmd = _T("  <菜口單>   ", "")
            EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10) & Chr(13) & Chr(10))
        Else
            vCmd = _T("  <飲料單>   ", "")
            EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10) & Chr(13) & Chr(10))
        End If
        ' The order number alone is centred, and left alignment is restored right after it.
        vCmd = ESC & "a" & Chr(1)  '27 97 1
        EP_Put(pvKPortPrinter, vHandle, vCmd)
        vCmd = vOrderPID
        EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10))
        vCmd = ESC & "a" & Chr(0)  '27 97 0
        EP_Put(pvKPortPrinter, vHandle, vCmd)
        vCmd = ESC & "!" & Chr(0)  '27 33 0
        EP_Put(pvKPortPrinter, vHandle, vCmd)
        vCmd = FS & "!" & Chr(0)  '28 33 0
        EP_Put(pvKPortPrinter, vHandle, vCmd)

        EP_Put(pvKPortPrinter, vHandle, Chr(13) & Chr(10))

        EP_SetSpace(pvKPortPrinter, vHandle)

        'Taking time
        vCmd = _T("點單時間:", "") & LeftFS(pvOrderTime, 5)
        EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10))
        'line
        vCmd = "---------------------------------------"
        EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10))
        '--------------------------
        ' Print Details
        '--------------------------
        vKPEscp_DH = GetSetting("AP7", "KP", "EscP_DH")

        ' With EscP_DH "Y", the detail lines print in double height only (ESC ! 16, FS ! 8). The
        ' reset after the loop cancels it.
        If vKPEscp_DH = "Y" Then
            vCmd = ESC & "!" & Chr(16)  '27 33 16
            EP_Put(pvKPortPrinter, vHandle, vCmd)

            vCmd = FS & "!" & Chr(8)  '28 33 8
            EP_Put(pvKPortPrinter, vHandle, vCmd)
        End If

        vTotalAmt = 0

        vRecTotal = 0
        vTmp_Qty = 0
        Do While Not vOrderi.EOF
            ' Appending "" before Val turns a null field into 0 rather than an error.
            vListNo = Val(vOrderi.Item("ListNo") & "")
            vItemName = vOrderi.Item("ItemName") & ""
            vItemType = vOrderi.Item("ItemType") & ""
            vQty = Val(vOrderi.Item("Qty") & "")
            vAmt = Val(vOrderi.Item("Amt") & "")
            vPriceCap = vOrderi.Item("PriceCap") & ""
            vRemark = vOrderi.Item("Remark") & ""
            '---
            vRecTotal = vRecTotal + 1
            ' The item type only changes how the name looks. S2/SX gets a " -" prefix, A1/AN and
            ' T1/TN are wrapped in parentheses, and S1/SN and other types print unchanged.
            Select Case vItemType
                Case "S1", "SN"
                Case "S2", "SX"
                    vItemName = " -" & vItemName
                    vTmp_Qty = vTmp_Qty + vQty
                Case "A1", "AN"
                    vItemName = " (" & vItemName & ")"
                    vTmp_Qty = vTmp_Qty + vQty
                Case "T1", "TN"
                    vItemName = " (" & vItemName & ")"
                Case Else
                    vTmp_Qty = vTmp_Qty + vQty

            End Select
            '-----------------------------------------------------
            'Print name TYPE  & ITEMNAME -fLAVOR
            '  with price to reduce
            '-------------------------------------------------------
            vCmd = ""
            ' A price cap is joined with a dash. For example, "Beef" with cap "L" and Qty 2 prints
            ' "Beef-L X 2", or the quantity padded to width 3 and then the name when msKPAlertQty
            ' is "Y".
            If vPriceCap = "" Then
                vCmd = vCmd & vItemName & ""
            Else
                vCmd = vCmd & vItemName & "-" & vPriceCap & ""
            End If
            If msKPAlertQty = "Y" Then
                vCmd = FixLenRight(CStr(vQty), 3) & " " & vCmd
                EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10))
            Else
                vCmd = vCmd & " X " & vQty
                EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10))
            End If
            '--------------------------------------------------
            ' print remark
            '--------------------------------------------------
            If vRemark <> "" Then
                vCmd = " >" & vRemark
                EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10))
            End If
            ' The amount total sums every fetched row, including modifier rows.
            vTotalAmt = vTotalAmt + vAmt

            vOrderi.MoveNext()
        Loop
        vCmd = ESC & "!" & Chr(0)  '27 33 0
        EP_Put(pvKPortPrinter, vHandle, vCmd)
        vCmd = FS & "!" & Chr(0)  '28 33 0
        EP_Put(pvKPortPrinter, vHandle, vCmd)
        'line
        vCmd = "---------------------------------------"
        EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10))
        '-------------------------------------------------
        ' print total
        '-------------------------------------------------
        vCmd = _T("  <共計", "") & CStr(vRecTotal) & _T("項> ", "")
        EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10))

        If msPrintOrderTotal = "Y" Then
            vCmd = ESC & "!" & Chr(48)  '27 33 48
            EP_Put(pvKPortPrinter, vHandle, vCmd)
            vCmd = FS & "!" & Chr(12)  '28 33 12
            EP_Put(pvKPortPrinter, vHandle, vCmd)


            ' Int drops the fraction before formatting with gAmtFmt, so 125.7 prints as 125.
            vTotalAmt = Int(vTotalAmt)
            vCmd = FixLenRight(_T("小計:", "") & Format(vTotalAmt, gAmtFmt) & _T("元", ""), PASSTHROUGH)

            EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10))

            vCmd = ESC & "!" & Chr(0)    '27 33 0
            EP_Put(pvKPortPrinter, vHandle, vCmd)
            vCmd = FS & "!" & Chr(0)    '28 33 0
            EP_Put(pvKPortPrinter, vHandle, vCmd)
        End If

        vCmd = ""
        ' A blank line feeds the last text clear of the cutter before GS V 1 cuts the paper.
        EP_Put(pvKPortPrinter, vHandle, vCmd & Chr(13) & Chr(10))
        'cutting
        vCmd = GS & "V" & Chr(1)   '29 86 1
        EP_Put(pvKPortPrinter, vHandle, vCmd)
        DoEvents()

        '----------------
        Print_KListESC = True
        '----------------
E9:
        ' Resume Next here keeps a failure while closing the port from jumping back into EH.
        On Error Resume Next
        EP_Close(pvKPortPrinter, vHandle)
        Exit Function
' ErrorProc handles the error, and Resume E9 then closes the port and returns False.
EH:
        ErrorProc("Print_KListESC")
        Resume E9
        Resume Next

    End Function
End Class
