' Prints a packing slip for one order through the vsp VSPrinter control to the named printer. It
' reads the open order header from ORDERH, then the order's ORDERI rows, either as stored or
' grouped so that identical items are summed. It lays out a header, a two-column item table, an
' optional amount total, a per-department or item-count summary, an optional customer block and
' footer remarks. The function returns True only once EndDoc has run, and any runtime error goes
' to ErrorProc. Option Compare Text makes string comparisons here case-insensitive, so "y" matches
' "Y".
Option Compare Text

Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports AxVSPrinter8Lib.AxVSPrinter
Imports C1.Win.C1FlexGrid

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    Function PrintPack58S1(ByVal psOrderPID As String, ByVal psOrderTime As String, psPackPrinter As String)
        On Error GoTo Err_Renamed

        Dim lrOrderI As FitsRS
        Dim lsErr As String = ""
        Dim lsCustName As String

        Dim lo As Object
        Dim ltOrderH As ORDERH

        Dim licount As Object
        Dim lsItemType As Object
        Dim lsTit1 As Object
        Dim lsCustInfo As Object

        Dim lsTmp As Object

        Dim lsPackAddr As String

        Dim lsRemark As Object

        Dim lsItemName As Object

        Dim ldItemAmt As Object
        Dim ldItemQty As Object
        Dim ldSumAmt As Object
        Dim ldSumQty As Object
        Dim lsPriceCap As Object

        Dim lsRefKPType As String
        Dim lsRefKPTName As String

        Dim lsTel As Object
        Dim lsAddr1 As Object
        Dim lsAddr2 As Object
        Dim lsRemark1 As Object

        On Error GoTo Err_Renamed

        ' Starts as False so every early Exit Function and every error path reports that nothing
        ' was printed.
        PrintPack58S1 = False

        ' The device must be chosen before StartDoc, since the whole document goes to this
        ' printer.
        vsp.Device = psPackPrinter

        ' lo records whether the trailing control-font "C" at the end of the slip is skipped; it
        ' is skipped when the NoBell setting is "Y".
        If GetSetting("AP7", "KP", "NoBell", "") = "Y" Then
            lo = True
        Else
            lo = False
        End If

        ltOrderH = New ORDERH
        ' Only an unclosed header (OPDate still null) is accepted; if none exists, the error is
        ' logged and shown, and the function returns False.
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERH"
        vSQL = vSQL & " Where OPDate Is Null"
        vSQL = vSQL & "   AND OrderPID = " & QuotStr(psOrderPID)

        lrOrderI = goFC.Execute(vSQL)
        If lrOrderI.EOF = True Then
            lsErr = _T("無法讀取點單資料") & psOrderPID
            WriteLog(lsErr)
            frmMsg.ShowMsg(lsErr)
            Exit Function
        Else
            ltOrderH.AreaNo = lrOrderI!AreaNo
            ltOrderH.CheckNo = lrOrderI!CheckNo
            ltOrderH.CustTotal = lrOrderI!CustTotal
            ltOrderH.OPDate = lrOrderI!OPDate
            ltOrderH.OrderDate = lrOrderI!OrderDate
            ltOrderH.OrderPID = lrOrderI!OrderPID
            ltOrderH.TblName = lrOrderI!TblName
            ltOrderH.TblNo = lrOrderI!TblNo
            ltOrderH.TblSeq = lrOrderI!TblSeq
            ltOrderH.UserID = lrOrderI!UserID

            ltOrderH.AreaNo = lrOrderI!AreaNo
            ' Appending "" turns a database null into an empty string, so the later Remark and
            ' BillTime tests against "" work.
            ltOrderH.Remark = lrOrderI!Remark & ""
            ltOrderH.BillTime = lrOrderI!BillTime & ""
            ltOrderH.UserID = lrOrderI!UserID & ""

        End If


        ' 讀取訂單餐別資料
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERI"
        vSQL = vSQL & " Where OrderPID = " & QuotStr(psOrderPID)
        vSQL = vSQL & "   AND OPDate Is Null"
        ' An empty psOrderTime means a reprint covering every order time; the header then shows
        ' the current time instead of the order time.
        If psOrderTime <> "" Then
            vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime)
        End If

        ' Dine-in orders (AreaNo below 90 and a nonzero TblNo) print only rows whose ServType
        ' starts with the _T("外") prefix. For example, AreaNo 5 with TblNo 12 is filtered, while
        ' AreaNo 95 or TblNo 0 prints every row.
        If ValFS(ltOrderH.AreaNo) >= 90 Or ValFS(ltOrderH.TblNo) = 0 Then
        Else
            vSQL = vSQL & "   AND ServType like '" & _T("外") & "%' "
        End If
        vSQL = vSQL & "   ORDER BY ListNO"

        '20130331 for AP7
        '合併相同的單點資料
        If mvSortByType = "Y" Then
            vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
            vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
            vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
            vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(psOrderPID)
            vSQL = vSQL & "   AND i.OPDate Is Null"
            '20130119
            If ValFS(ltOrderH.AreaNo) >= 90 Or ValFS(ltOrderH.TblNo) = 0 Then
            Else
                vSQL = vSQL & "   AND ServType like '" & _T("外") & "%' "
            End If

            If psOrderTime <> "" Then
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime)
            End If
            vSQL = vSQL & " Group by i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID " _
                 & " , i.Remark"
            vSQL = vSQL & " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID " _
                 & " , i.Remark"
        End If

        lrOrderI = goFC.Execute(vSQL)
        ' With no rows, only the SQL is logged; no document is started and the function returns
        ' False.
        If lrOrderI.EOF = True Then
            lsErr = "SQL:" & vSQL
            WriteLog(lsErr)
        Else
            ' The customer name is the text before the first dash of the order ID, e.g. "A12-003"
            ' gives "A12".
            lsCustName = LeftFS(psOrderPID, InStr(psOrderPID, "-") - 1)
            vsp.StartDoc()
            With vsp
                ' In the table strings, '#' separates columns and ';' ends a row; layouts such as
                ' "<2025#>675" give each column's alignment and width.
                .TableSep = "#;"
                .SpaceBefore = 50
                .LineSpacing = 110

                ' Start To Process Print Kitchen Data
                .TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)

                .FontName = "Arial"
                .CurrentX = 500
                .FontSize = 14
                .Paragraph = "  " & _T("<打包單>")

                .CurrentX = mvXLT + 200

                .CurrentY = .CurrentY + 100
                .FontBold = True
                .FontSize = 10

                ' Either setting prints the shortened customer name in place of the full order ID.
                If msPrintNoSeqNo = "Y" Or gvHideTimeMark = "P" Then
                    .Paragraph = lsCustName
                Else
                    .Paragraph = psOrderPID
                End If

                .CurrentX = mvXLT + 50

                .CurrentY = .CurrentY + 100
                .FontBold = False

                ' The staff line is written without a paragraph break; the next Paragraph, holding
                ' either the guest count or an empty string, completes the line.
                If psOrderTime = "" Then
                    ' 補印， 只顯示時份
                    .CtlText = _T("補印:") & "" & FormatFS(Now(), "HH:mm") & "  " & _T("人員:") & FixLenLeft(ltOrderH.UserID, 6)
                Else
                    ' Only the first five characters of the order time are kept, e.g. "12:34:56"
                    ' prints as "12:34".
                    .CtlText = _T("點單:") & "" & LeftFS(psOrderTime, 5) & "  " & _T("人員:") & FixLenLeft(ltOrderH.UserID, 6)
                End If
                If ValFS(ltOrderH.CustTotal) > 0 Then
                    .Paragraph = "  " & _T("客數:") & ltOrderH.CustTotal
                Else
                    .Paragraph = ""
                End If
                ' The order remark takes precedence, and BillTime prints only when there is no
                ' remark.
                If ltOrderH.Remark <> "" Then
                    .CurrentY = .CurrentY + 30
                    lsTmp = "  [" & ltOrderH.Remark & "]"
                    .Paragraph = lsTmp
                Else
                    If ltOrderH.BillTime <> "" Then
                        .CurrentY = .CurrentY + 30
                        lsTmp = "  [" & ltOrderH.BillTime & "]"
                        .Paragraph = lsTmp
                    End If
                End If
                .CurrentY = .CurrentY + 50
                .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)

                .LineSpacing = 110
                .SpaceBefore = 70

                .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
                '----------------
                ' pr Item List
                If msKPAlertQty = "Y" Then
                    lsTit1 = "^675#<2025"
                    lsTmp = _T("數量#      品名;")
                Else
                    lsTit1 = "<2025#>675"
                    lsTmp = _T("      品名#數量;")
                End If

                .AddTable(lsTit1, "", lsTmp)

                .FontBold = False
                .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
                .CurrentY = .CurrentY + 20

            End With

            ' ldSumAmt totals the amount of every row, licount counts printed rows, and ldSumQty
            ' counts only main items.
            ldSumAmt = 0
            licount = 0
            ldSumQty = 0
            Do Until lrOrderI.EOF = True

                lsItemName = lrOrderI!ItemName & ""
                lsItemType = lrOrderI!ItemType & ""
                ldItemQty = ValFS(lrOrderI!Qty & "")
                ldItemAmt = ValFS(lrOrderI!Amt & "")
                lsPriceCap = lrOrderI!PriceCap & ""
                lsRemark = lrOrderI!Remark & ""

                With vsp
                    .TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)
                    .FontSize = 10
                    .FontBold = False
                End With

                licount = licount + 1

                ' Side (A1/AN) and topping (T1/TN) rows are indented in parentheses and left out
                ' of the quantity count. S2/SX rows get a " -" prefix and are counted. For
                ' example, S1 with qty 2 plus T1 with qty 2 gives ldSumQty 2 and licount 2.
                Select Case lsItemType
                    Case "S1", "SN"
                        ldSumQty = ldSumQty + ldItemQty
                    Case "S2", "SX"
                        ' 20130129 主+副頂展開
                        lsItemName = " -" & lsItemName
                        ldSumQty = ldSumQty + ldItemQty
                    Case "A1", "AN" '白飯
                        lsItemName = " (" & lsItemName & ")"
                    Case "T1", "TN" '頂
                        lsItemName = " (" & lsItemName & ")"
                    Case Else '單點項目
                        ldSumQty = ldSumQty + ldItemQty
                End Select

                lsTmp = ""
                ' A non-empty PriceCap is appended after a dash, e.g. "Noodle-L".
                If lsPriceCap = "" Then
                    lsTmp = lsTmp & lsItemName
                Else
                    lsTmp = lsTmp & lsItemName & "-" & lsPriceCap
                End If

                ' The _T("外帶") word is removed from the remark, so a remark consisting only of
                ' that word adds no bracket.
                lsRemark = Replace(lsRemark, _T("外帶"), "")
                If lsRemark <> "" Then

                    lsTmp = lsTmp & " [" & lsRemark & "]"

                End If

                If msKPAlertQty = "Y" Then
                    ' Each row must match the column order chosen in lsTit1 above.
                    lsTmp = ldItemQty & "#" & lsTmp & ";"
                Else
                    lsTmp = lsTmp & "#" & ldItemQty & ";"
                End If

                vsp.AddTable(lsTit1, "", lsTmp)

                ldSumAmt = ldSumAmt + ldItemAmt
                lrOrderI.MoveNext()
            Loop

            vsp.DrawLine(mvXLT, vsp.CurrentY, 2800, vsp.CurrentY)

            ' The summed amount goes through bmBK3.TrimAmtFS before it can be printed as the order
            ' amount.
            ldSumAmt = bmBK3.TrimAmtFS(ldSumAmt)

            If msPrintOrderTotal = "Y" Then
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.FontSize = 10
                vsp.FontBold = True
                vsp.TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

                vsp.TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)

                lsTit1 = ">1350#<1200;"

                ' The trailing True argument is passed with the total row, whose layout uses its
                ' own lsTit1.
                vsp.AddTable(lsTit1, "", _T("點單金額:") & "#" & FormatFS(ldSumAmt, gAmtFmt) & "" & ";", "", "", True)

            End If

            vsp.FontSize = 10

            vsp.FontBold = False

            vsp.CurrentY = vsp.CurrentY + 150

            '20130129 每部門廚師打包單的看板分菜數量-續
            If mvPackSumKPTYPE = "Y" Then
                vSQL = " SELECT RefKPTYPE, sum(Qty) as SumQty "
                vSQL = vSQL & " From ORDERI"
                vSQL = vSQL & " Where OrderPID = " & QuotStr(psOrderPID)
                vSQL = vSQL & "   AND OPDate Is Null"
                If psOrderTime <> "" Then
                    vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime)
                End If
                vSQL = vSQL & "   AND ItemType <> 'A1' "
                vSQL = vSQL & "   AND ItemType <> 'AN' "
                vSQL = vSQL & "   AND ItemType <> 'T1' "
                vSQL = vSQL & "   AND ItemType <> 'TN' "
                If ValFS(ltOrderH.AreaNo) >= 90 Or ValFS(ltOrderH.TblNo) = 0 Then
                Else
                    vSQL = vSQL & "   AND ServType in ( " & QuotStr(_T("外帶")) & ", " _
                         & QuotStr(_T("外賣")) & ", " _
                         & QuotStr(_T("外送")) & ") "
                End If
                vSQL = vSQL & "  Group By RefKPTYPE "

                lrOrderI = goFC.Execute(vSQL)
                lsRefKPType = ""
                lsRefKPTName = ""
                Do Until lrOrderI.EOF = True
                    lsRefKPType = lrOrderI!RefKPType & ""
                    ldSumQty = ValFS(lrOrderI!SumQTy & "")
                    ' When no description is found for the code, the label becomes the code
                    ' followed by the _T("部門") word.
                    If GetCodeDscp("KPTYPE", lsRefKPType, lsRefKPTName) = False Then
                        lsRefKPTName = lsRefKPType & _T("部門")
                    End If
                    vsp.Paragraph = "  " & lsRefKPTName & " : " & ldSumQty & _T("份")
                    lrOrderI.MoveNext()
                Loop
                vsp.Paragraph = FormatFS(Date.Now, "YYYY/MM/DD")
            Else
                ' DateFormat 不可長於 20 個字元
                vsp.Paragraph = FormatFS(Now(), "MM/DD HH:mm") & " <" & _T("項") & licount & ", " & _T("份數:") & ldSumQty & "> "
            End If

            lsPackAddr = ""
            ' A missing PrintPackAddr parameter counts as "N"; the value is uppercased before the
            ' test.
            If goFC.GetParamValue("PrintPackAddr", lsPackAddr) = False Then
                lsPackAddr = "N"
            Else
                lsPackAddr = UCase(lsPackAddr)
            End If

            ' AreaNo 99 never prints the customer block, whatever the parameter says.
            If ValFS(ltOrderH.AreaNo) = 99 Then lsPackAddr = "N"

            If lsPackAddr = "Y" Then

                ' AreaNo 91 to 98 looks up Cust by the derived customer name, falling back to
                ' Mobile when Tel1 is empty. Otherwise, for names starting with the _T("外送")
                ' prefix, the order Remark is used as CustNo, and CustNO fills the phone line.
                If ValFS(ltOrderH.AreaNo) >= 91 Or LeftFS(lsCustName, 2) = _T("外送") Then
                    lsTel = ""
                    lsAddr1 = ""
                    lsAddr2 = ""
                    lsCustInfo = ""
                    lsRemark1 = ""

                    If ValFS(ltOrderH.AreaNo) >= 91 Then
                        vSQL = "Select Tel1 , BillAddr1 , BillAddr2, Remark1, Mobile From Cust "
                        vSQL = vSQL & " Where CustName = " & QuotStr(lsCustName)
                        lrOrderI = goFC.Execute(vSQL)
                        If lrOrderI.EOF = False Then
                            lsCustInfo = lsCustName
                            lsTel = lrOrderI!Tel1 & ""
                            If lsTel = "" Then
                                lsTel = lrOrderI!Mobile & ""
                            End If
                            lsAddr1 = lrOrderI!BillAddr1 & ""
                            lsAddr2 = lrOrderI!BillAddr2 & ""
                            lsRemark1 = lrOrderI!Remark1 & ""
                        End If
                    Else
                        vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                        vSQL = vSQL & " Where CustNo = " & QuotStr(ltOrderH.Remark)
                        lrOrderI = goFC.Execute(vSQL)
                        If lrOrderI.EOF = False Then
                            lsCustInfo = lrOrderI!CustName & ""
                            lsTel = lrOrderI!CustNO & ""
                            lsAddr1 = lrOrderI!BillAddr1 & ""
                            lsAddr2 = lrOrderI!BillAddr2 & ""
                            lsRemark1 = lrOrderI!Remark1 & ""
                        End If
                    End If
                    ' A lone "." paragraph separates the customer block from the summary above.
                    ' The labels still print, empty, when no Cust row matches.
                    vsp.Paragraph = "."
                    vsp.Paragraph = _T("客戶") & ":" & lsCustInfo
                    vsp.Paragraph = _T("電話") & ":" & lsTel
                    vsp.Paragraph = _T("地址") & ":" & lsAddr1 & "" & lsAddr2
                    vsp.Paragraph = _T("備註") & ":" & lsRemark1

                End If
            End If


            vsp.FontSize = 10
            ' Each configured footer remark prints on its own line, and an empty one is skipped.
            If mvPrintPackRemark1 <> "" Then
                vsp.Paragraph = " " & mvPrintPackRemark1
            End If
            If mvPrintPackRemark2 <> "" Then
                vsp.Paragraph = " " & mvPrintPackRemark2
            End If

            vsp.FontBold = False

            ' The control-font "C" is written only when NoBell is not "Y".
            If lo = False Then
                vsp.FontSize = 10
                vsp.FontName = "control"
                vsp.CtlText = "C"

            End If
            lo = True


            ' EndDoc sends the finished document to the printer, and only then is success
            ' reported.
            vsp.EndDoc()

            PrintPack58S1 = True
        End If

' This is the common exit for both the normal path and the error path; the result keeps whatever
' value it last held.
Err_Exit:
        On Error Resume Next
        Exit Function

Err_Renamed:

        ' The error is reported under this function's name, and Resume Err_Exit clears it and
        ' leaves with the current result, False unless EndDoc had already completed.
        ErrorProc("PrintPack58S1")
        Resume Err_Exit
        Resume Next

    End Function

End Class
