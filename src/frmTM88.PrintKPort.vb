' Prints the kitchen output for one order, order time and kitchen port: first an optional list
' slip of all matching items with a header, columns and footer, then optional per-item slips. The
' order header, area remark and item rows are read, and the table count, take-out state and slip
' title are worked out. The list part and the item part both use these values, and the list part
' may jump straight to the item part. Slip numbers come from GetNextXXNo, and the item part writes
' them back to ORDERI.KSMark so that a later call prints those rows as reprints. Form fields such
' as mvHRemark, mvPrintSNo, KPortSlipNo and mvBELL_FLAG are set here as shared state. Option
' Compare Text makes every string test case-insensitive, so "red", "y" or a "!r" suffix match the
' same as their upper-case forms.
Option Compare Text

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    Function PrintKPort( _
        ByVal pvOrderPID, _
        ByVal pvOrderTime, _
        ByVal pvKPort, _
        ByVal pvPrinter, _
        ByVal pvPrintList, _
        ByVal pvPrintItem, _
        ByVal pvPreview _
        )
        ' Any runtime error goes to ErrorHandler, which logs it and resumes at the next statement,
        ' so a failing query or printer call does not stop the rest of the function.
        On Error GoTo ErrorHandler
        ' Defaults to False. An empty printer name, a printer that is not installed and an order
        ' header that cannot be found return with this value; every other exit sets True first.
        PrintKPort = False
        Dim rs As FitsRS
        Dim oRs As FitsRS
        Dim iRs As FitsRS
        Dim vMsg As String
        Dim vo As ORDERH
        Dim mvAmt
        Dim vDESC As String
        Dim vCustTotal, vColumn, vCustTotalUnit, vPrintName, vItemName, vMemo, mvItemType
        Dim vKSCount As String
        Dim vKPMark, vSlipMsg
        Dim vPrinterRemark As String
        Dim vKSMark, vStr, vRED, mvListNO
        Dim vAUTO As String
        Dim vCrsNo, vOrderUserID, vItemPrice, vPriceCap, vSlipRed, vNoPrint, vTakeOut
        Dim vKSeqNo As String
        Dim vLastQty, vRemark, vClass, vItemRemark, vRNo, vServType
        Dim i
        Dim vLastSubTotal, vGArea, vTypeNo, vAddRemark, vSeqNo, vItemQty, vSubType, vItemcode, vItemUnit, vSplitS1Item
        Dim vLastSubSum As Decimal = 0
        Dim mvAuto As String = ""

        mvHRemark = ""
        ' The preview flag only decides whether the output goes to the preview window or to the
        ' device set below.
        If pvPreview = True Then
            vsp.Preview = True
        Else
            vsp.Preview = False
        End If

        ' The printer name must be checked before it is assigned to vsp.Device; an empty or
        ' missing device is logged and nothing is printed.
        If pvPrinter = "" Then
            vMsg = _T("廚房印表機設定錯誤(pvPrinter), 無法列印:") & pvPrinter
            WriteLog(vMsg)
            Exit Function
        End If

        If IsPrinterInstalled(pvPrinter) = False Then
            vMsg = _T("廚房印表機尚未安裝(pvPrinter), 無法列印:") & pvPrinter
            WriteLog(vMsg)
            Exit Function
        End If

        vsp.Device = pvPrinter

        ' Lets pending window messages run before the run of database queries and print calls that
        ' follows.
        DoEvents()

        ' mvBELL_FLAG set to True suppresses the "C" character that is sent in the "control" font
        ' just before EndDoc of the list slip. The chkNoBell setting "Y" or the printer named
        ' "CPrinter" set it to True; any other printer leaves it False, so the "C" is sent.
        If GetSetting("BK3", "KP", "chkNoBell", "") = "Y" Then
            mvBELL_FLAG = True
        Else
            If pvPrinter = "CPrinter" Then
                mvBELL_FLAG = True
            Else
                mvBELL_FLAG = False
            End If
        End If

        vo = New ORDERH

        ' Only open orders (OPDate still null) are read, so a closed order returns False here with
        ' a log entry.
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERH"
        vSQL = vSQL & " Where OPDate Is Null"
        vSQL = vSQL & "   AND OrderPID = " & QuotStr(pvOrderPID)
        rs = FitsDB.goFC.Execute(vSQL)
        If rs.EOF Then
            vMsg = _T("無法讀取點單主檔:") & pvOrderPID
            WriteLog(vMsg)
            Exit Function
        Else
            vo.AreaNo = rs("AreaNo")
            vo.CheckNo = rs("CheckNo")
            vo.CustTotal = rs("CustTotal")
            vo.OPDate = rs("OPDate")
            vo.OrderDate = rs("OrderDate")
            vo.OrderPID = rs("OrderPID")
            vo.TblName = rs("TblName")
            vo.TblNo = rs("TblNo")
            vo.TblSeq = rs("TblSeq")
            vo.UserID = rs("UserID") & ""
            vo.ServID = rs("ServID") & ""
            ' AreaNo is assigned again through ValFS, so the numeric value is what the take-out
            ' test (>= 90) and the unquoted TBLAREA query below use.
            vo.AreaNo = ValFS(rs("AreaNo") & "")
            vo.FileDate = rs("FileDate") & ""
            vo.UpdDate = rs("UpdDate") & ""

            ' A header remark that starts with the three-character table-count prefix collects
            ' every other open header whose Remark is the main-table prefix plus this table's name
            ' and whose CheckNo is at most 6 characters long. Their table names are appended in
            ' area/table order. For example, remark "桌數:3" with linked tables A2 and A3 becomes
            ' "桌數:3/A2/A3". That text is printed under the title when mvChkPrintKPremark is "Y".
            mvHRemark = rs("Remark") & ""
            If LeftFS(mvHRemark, 3) = _T("桌數:") Then
                vSQL = "SELECT TblName, OrderPID, OrderAmt , 'V' "
                vSQL = vSQL & " From OrderH "
                vSQL = vSQL & " WHERE OPDate is NULL "
                vSQL = vSQL & "   AND len(CheckNo) <= 6 "
                vSQL = vSQL & "   AND Remark = " & QuotStr(_T("主:") & vo.TblName)
                vSQL = vSQL & " order by areano , tblno "
                oRs = FitsDB.goFC.Execute(vSQL)
                Do While Not oRs.EOF
                    mvHRemark = mvHRemark & "/" & oRs("TblName")
                    oRs.MoveNext()
                Loop
            End If


            'Print Take Out Number Title
            vGArea = False
            ' An order counts as take-out (vGArea) when its area number is 90 or more, or when the
            ' order ID starts with one of the four listed two-character prefixes. For example,
            ' AreaNo 92 is take-out whatever the order ID is. The result drives skipping, red
            ' printing and slip splitting in both parts.
            If vo.AreaNo >= 90 Then
                vGArea = True
            Else
                Select Case LeftFS(pvOrderPID, 2)
                    Case _T("外賣"), _T("外帶"), _T("外送"), _T("(外")
                        vGArea = True
                End Select
            End If

            ' When mvKPNoTakeOut is "Y", take-out orders print neither the list slip nor the item
            ' slips, and still report success.
            If mvKPNoTakeOut = "Y" Then
                If vGArea = True Then
                    PrintKPort = True
                    GoTo ErrorExit
                End If

            End If

            ' The area's Remark is kept in vDESC. The value "RED" prints the list header in the
            ' red font and routes every item slip to PrintKPortRed.
            vSQL = "Select * From TBLAREA"
            vSQL = vSQL & " WHERE AreaNo = " & vo.AreaNo
            rs = FitsDB.goFC.Execute(vSQL)
            vDESC = ""
            If Not rs.EOF Then
                vDESC = rs("Remark") & ""
            End If

            ' The base item set is this order's open rows for the given order time and port,
            ' without names starting with "^", ordered by ListNO. It is also the set the item part
            ' walks when no sort mode is in use or the list part was skipped.
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " WHERE OrderPID = " & QuotStr(pvOrderPID)
            vSQL = vSQL & "   AND OPDate Is Null"
            vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime)
            vSQL = vSQL & "   AND KPort = " & QuotStr(pvKPort)
            vSQL = vSQL & "   AND Left(ItemName, 1) <> '^' "
            vSQL = vSQL & "   ORDER BY ListNO"
            iRs = FitsDB.goFC.ExecuteSet(vSQL)
            ' No matching items means nothing to print for this port, which counts as success.
            If iRs.EOF Then
                PrintKPort = True
                GoTo ErrorExit
            End If
            ' The first row's order user and kitchen type are used for the whole slip, so rows in
            ' one call are assumed to share them.
            vOrderUserID = iRs("OrderUserID") & ""
            vClass = iRs("RefKPType") & ""

            'check if RED
            vSlipMsg = ""
            vPrinterRemark = ""
            ' The KPTYPE code description becomes the slip's department label. When the lookup
            ' fails, the raw RefKPType code is used instead. A returned printer remark of "RED"
            ' forces the red header.
            If GetCodeDscp("KPTYPE", vClass, vSlipMsg, vPrinterRemark) = False Then
                vSlipMsg = vClass
            End If

            vKPMark = iRs("KPMark") & ""

            ' An empty KPMark on the first row takes a new list number; a filled one is reused
            ' as-is and the slip is titled as a reprint.
            If vKPMark = "" Then 'No Update.
                ' The counter key depends on the port length. A port of up to 4 characters is used
                ' whole, with gvNoByDate as the sequence name. Longer ports use their last 4
                ' characters, with the last 6 characters of gvNoByDate plus "KP". For example,
                ' port "HALLKP02" counts under "KP02".
                If Len(pvKPort) <= 4 Then
                    vCrsNo = pvKPort
                    vAUTO = gvNoByDate
                Else
                    vCrsNo = RightFS(pvKPort, 4)
                    vAUTO = RightFS(gvNoByDate, 6) & "KP"
                End If

                ' KPortSlipNo is passed to GetNextXXNo and receives the new number. On failure it
                ' is logged and set to 0, so the title and document name show "0000".
                If FitsDB.goFC.GetNextXXNo(vCrsNo, vAUTO, KPortSlipNo, mvAuto) = False Then
                    vMsg = _T("編號程序錯誤-") & "KPort:" & pvKPort & "/NoBy:" & gvNoByDate
                    WriteLog(vMsg)
                    KPortSlipNo = 0
                End If

                ' With gvHideTimeMark "Y" or "P" the title carries no number. Otherwise a header
                ' whose FileDate differs from UpdDate gets the add-order title, and every other
                ' header gets the normal title. In both cases the number is padded to four digits,
                ' so number 7 prints as "-0007".
                Select Case gvHideTimeMark
                    Case "Y"
                        mvPrintSNo = vSlipMsg & _T("出菜單")
                    Case "P"
                        mvPrintSNo = vSlipMsg & _T("出菜單")
                    Case Else
                        If vo.FileDate <> vo.UpdDate Then
                            mvPrintSNo = vSlipMsg & _T("加點單-") & FormatFS(KPortSlipNo, "0000")
                        Else
                            mvPrintSNo = vSlipMsg & _T("出菜單-") & FormatFS(KPortSlipNo, "0000")
                        End If
                End Select

            Else

                ' On a reprint the numeric value of the stored mark feeds the document name, while
                ' the title shows the mark text itself.
                KPortSlipNo = CInt(ValFS(vKPMark))

                ' Kitchen types AK and KA keep the normal title even when the mark already exists;
                ' every other type is titled as a reprint.
                Select Case vClass
                    Case "AK", "KA"
                        mvPrintSNo = vSlipMsg & _T("出菜單-") & vKPMark
                    Case Else
                        mvPrintSNo = vSlipMsg & _T("補印單-") & vKPMark
                End Select

                ' This runs after the choice above and overrides it. "Y" drops the number, and "P"
                ' shows "-C" plus the mark's last two characters, so mark "0123" prints "-C23".
                Select Case gvHideTimeMark
                    Case "Y"
                        mvPrintSNo = vSlipMsg & _T("出菜單")
                    Case "P"
                        mvPrintSNo = vSlipMsg & _T("出菜單-C") & RightFS(vKPMark, 2)
                End Select

            End If


            ' When the list slip is not wanted, control jumps to the item part. The take-out flag,
            ' area remark, slip label and header values are already set by then, and the item part
            ' needs them.
            If pvPrintList <> "Y" Then
                GoTo PrintItem
            End If

            ' The document name joins the printer, department, order ID and four-digit list
            ' number. It is written to "<printer>.log" after EndDoc when mvLogMode is "Y", then
            ' reset to the program name.
            vsp.DocName = _T("[出單機_") & pvPrinter & "]" _
                        & _T("[部門_") & vSlipMsg & "]" _
                        & _T("[桌次_") & vo.OrderPID & "]" _
                        & _T(" 總單號:") _
                        & FormatFS(KPortSlipNo, "0000")

            vsp.StartDoc()

            vSlipRed = GetSetting("BK3", "KP", "chkPrintKPortRED", "")

            'Print Customer Total
            If mvChkPrintKPortCust = "Y" Then
                vCustTotal = vo.CustTotal & _T("位")
            Else
                vCustTotal = ""
            End If

            'Print Printer Name
            With vsp
                .LineSpacing = 110
                .SpaceBefore = 50
                ' The top margin is applied only when it is positive; 0 or less keeps the
                ' printer's default start position.
                If miKPortTopMargin > 0 Then
                    .CurrentY = miKPortTopMargin
                End If
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop
                '20121227 ..ADD CPrinter (RED)

                If vSlipRed = "Y" _
                    Or vPrinterRemark = "RED" Then
                    .FontName = "8 cpi (RED)"
                    .FontSize = 8
                    .CtlText = " " & vbNewLine
                    .CurrentY = .CurrentY - 250
                    .FontName = "Arial"
                    .FontSize = 13
                    .CtlText = pvPrinter & "     " & mvPrintSNo & "" & vbNewLine
                    .FontName = "8 cpi"
                    .FontSize = 8
                    .CtlText = " " & vbNewLine
                    .CurrentY = .CurrentY - 300
                Else
                    ' Without the red header, a "<RED>" paragraph in the red font is output first
                    ' when the area remark is "RED", or for a take-out order when mvKPTakeOutRED
                    ' is "Y". Then the title is printed with a 2800-wide rule under it.
                    If vDESC = "RED" Then
                        vsp.FontBold = False
                        vsp.FontName = "8 cpi (RED)"
                        vsp.FontSize = 8
                        vsp.Paragraph = "<RED>"
                    Else
                        If mvKPTakeOutRED = "Y" _
                            And vGArea = True Then
                            vsp.FontBold = False
                            vsp.FontName = "8 cpi (RED)"
                            vsp.FontSize = 8
                            vsp.Paragraph = "<RED>"
                        End If
                    End If
                    .FontName = "Arial"
                    .FontSize = 13
                    .FontBold = False
                    .CtlText = pvPrinter & "     " & mvPrintSNo & "" & vbNewLine
                    .DrawLine(0, .CurrentY, 2800, .CurrentY)
                    .CurrentY = .CurrentY + 90
                End If

                .FontName = "Arial"
                .FontSize = 20
                .FontBold = True
                ' msPrintNoSeqNo "Y" prints the table name; otherwise the order ID is printed. The
                ' customer suffix is added only when the header's CustTotal is positive.
                If msPrintNoSeqNo = "Y" Then
                    If ValFS(vo.CustTotal & "") > 0 Then
                        vStr = _T(" 桌: ") & vo.TblName & _
                        "  " & vCustTotal

                    Else
                        vStr = _T(" 桌: ") & vo.TblName
                    End If
                    .CtlText = vStr & vbNewLine
                Else
                    If ValFS(vo.CustTotal & "") > 0 Then

                        vStr = " " & pvOrderPID & _
                        "  " & vCustTotal


                    Else
                        vStr = "    " & pvOrderPID
                    End If
                    .CtlText = vStr & vbNewLine
                End If

                DoEvents()
                ' Body text uses the configured kitchen line spacing instead of the fixed 110 used
                ' for the title.
                .LineSpacing = miKPortLineSpace

                'Kitchen print area remark
                If mvChkPrintKPremark = "Y" Then
                    If mvHRemark <> "" Then
                        .FontSize = 14
                        .CurrentY = .CurrentY + 30
                        vStr = "   [" & mvHRemark & "]"
                        .Paragraph = vStr
                    End If
                End If


                'Print OrderTime/OrderUserID
                .FontSize = 10
                .FontBold = False
                .CurrentY = .CurrentY + 30
                ' The order user is padded to 16 characters so the time starts in a fixed column.
                ' The date shows the last 5 characters of gOPDate, followed by the order time as
                ' HH:mm.
                vStr = FixLenLeft(_T("點單: ") & vOrderUserID, 16) & _
                   _T("時間: ") & RightFS(gOPDate, 5) & "  " & FormatFS(pvOrderTime, "HH:mm")
                .Paragraph = vStr
                'Print line for begin
                .DrawLine(.MarginLeft, .CurrentY, mvWidth, .CurrentY)
                .FontName = "Arial"
                .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

                ' The column heading layout depends on KPortFORM. "ORDER" shows name, quantity and
                ' amount; "KPAlertQty" puts the quantity first; any other value shows name then
                ' quantity.
                Select Case KPortFORM
                    Case "ORDER"
                        .FontSize = 11
                        vColumn = "<2150|^650|>850"
                        vStr = _T("      品名|數量|金額;")
                    Case "KPAlertQty"
                        .FontSize = 8
                        vColumn = "<650|<3000"
                        vStr = _T("數量|        品名;")
                    Case Else
                        .FontSize = 8
                        vColumn = "<3000|<650"
                        vStr = _T("        品名|數量;")
                End Select
                .AddTable(vColumn, "", vStr)

                'Print line for end
                .DrawLine(.MarginLeft, .CurrentY, mvWidth, .CurrentY)
                .CurrentY = .CurrentY + 50
            End With

            ' Only "ORDER" sets a new column format for item rows. The other forms keep vColumn
            ' from the heading table above, so their rows line up with the heading.
            Select Case KPortFORM
                Case "ORDER"
                    vsp.TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
                    vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop
                    vsp.FontSize = 13
                    vsp.FontBold = False
                    vColumn = "2170|^570|^910"

                Case "KPAlertQty"
                    vsp.TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
                    vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop
                    vsp.FontSize = gvKPFontSize
                    vsp.FontBold = True
                Case Else
                    vsp.TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
                    vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop
                    vsp.FontSize = gvKPFontSize
                    vsp.FontBold = False
            End Select

            ' The recordset was read for its first row above; it is rewound before any sort mode
            ' replaces it or the loop walks it.
            iRs.MoveFirst()
            'Start print work. 
            If mvSortByType = "Y" Then '2016新增
                vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
                vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND i.KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "
                vSQL = vSQL & " Group by i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
                vSQL = vSQL & " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
                iRs = FitsDB.goFC.ExecuteSet(vSQL)
            ElseIf mvSortByType = "G" Then '20190606加
                vSQL = "Select i.StoreID, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
                vSQL = vSQL & " From ORDERI i "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND i.KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "
                vSQL = vSQL & " Group by i.StoreID, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
                vSQL = vSQL & " Order By i.StoreID, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
                iRs = FitsDB.goFC.ExecuteSet(vSQL)
            ElseIf mvSortByType = "S" Then
                vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark , Qty , Amt "
                vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND i.KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "
                vSQL = vSQL & " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
                iRs = FitsDB.goFC.ExecuteSet(vSQL)
            ElseIf mvSortByType = "T" Then
                vSQL = "Select i.* "
                vSQL = vSQL & " From ORDERI i  "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND i.KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "
                vSQL = vSQL & " Order By i.TypeNo, i.StoreID, i.ListNo"
                iRs = FitsDB.goFC.ExecuteSet(vSQL)
            End If

            ' vLastSubTotal sums the quantities of every row except A1/T1/AN/TN add-ons and is
            ' printed as the item count in the footer.
            mvListNO = 0
            vCustTotalUnit = 0
            vLastSubTotal = 0
            Do While Not iRs.EOF
                vItemName = iRs("ItemName") & ""
                ' A "---" row is a page break. A rule and a continuation note are printed, a new
                ' page starts, and the title and order ID are repeated with a continuation mark.
                If vItemName = "---" Then
                    vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, mvWidth, vsp.CurrentY)
                    vsp.Paragraph = _T("      (續次頁)")
                    vsp.NewPage()
                    vsp.Paragraph = mvPrintSNo & "  " & pvOrderPID & _T(" (續)")
                    vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, mvWidth, vsp.CurrentY)
                    vsp.CurrentY = vsp.CurrentY + 50
                Else
                    vItemRemark = iRs("Remark") & ""
                    ' When mvKPFire is set, rows whose remark starts with "^" are left off the
                    ' slip.
                    If mvKPFire <> "" _
                        And LeftFS(vItemRemark, 1) = "^" Then
                        GoTo NextItem
                    End If

                    ' A "------" row prints only an indented rule, with space above and below.
                    If vItemName = "------" Then
                        vsp.CurrentY = vsp.CurrentY + 100
                        vsp.DrawLine(vsp.MarginLeft + 100, vsp.CurrentY, mvWidth, vsp.CurrentY)
                        vsp.CurrentY = vsp.CurrentY + 200
                    Else
                        'if print find order as ItemOrderNo
                        If mvSortByType = "Y" Or mvSortByType = "ITEM" Then
                            mvListNO = mvListNO + 1
                        Else
                            mvListNO = ValFS(iRs("ListNo") & "")
                        End If

                        vRED = False
                        vPrintName = vItemName
                        mvItemType = iRs("ItemType") & ""
                        vLastQty = ValFS(iRs("Qty") & "")
                        mvAmt = ValFS(iRs("Amt") & "")
                        vPriceCap = iRs("PriceCap") & ""
                        ' Rows grouped by "G" carry no TypeNo, so "0" is used in the menu lookups
                        ' below.
                        If mvSortByType = "G" Then '20180713加(group by item)
                            vTypeNo = "0"
                        Else
                            vTypeNo = iRs("TypeNo") & ""
                        End If
                        vItemPrice = ValFS(iRs("Price") & "")
                        ' For names ending in ")", the two listed price-cap values are dropped so
                        ' they are not appended to the name.
                        If RightFS(vItemName, 1) = ")" Then
                            Select Case vPriceCap
                                Case _T("例"), _T("小")
                                    vPriceCap = ""
                            End Select
                        End If

                        vMemo = ""
                        ' When mvKPPrintMenuRemark is "Y", the menu item's Remark replaces the
                        ' printed name, but only if it is non-empty and not numeric. S2/SX/S3
                        ' items are looked up by name alone, with the lowest TypeNo first; all
                        ' other types match both TypeNo and name.
                        If mvKPPrintMenuRemark = "Y" Then
                            Select Case mvItemType
                                Case "S2", "SX", "S3"
                                    vSQL = "Select * FROM MENUITEM"
                                    vSQL = vSQL & " WHERE ItemName = " & QuotStr(vItemName)
                                    vSQL = vSQL & "  Order By TypeNo "
                                    rs = FitsDB.goFC.Execute(vSQL)
                                    If Not rs.EOF Then
                                        If Not rs("Remark") & "" = "" And Not IsNumeric(rs("Remark") & "") Then
                                            vPrintName = rs("Remark") & ""
                                        End If
                                    End If
                                Case Else
                                    vSQL = "Select * FROM MENUITEM"
                                    vSQL = vSQL & " WHERE TypeNo = " & vTypeNo
                                    vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName)
                                    rs = FitsDB.goFC.Execute(vSQL)
                                    If Not rs.EOF Then
                                        If Not rs("Remark") & "" = "" And Not IsNumeric(rs("Remark") & "") Then
                                            vPrintName = rs("Remark") & ""
                                        End If
                                    End If
                            End Select
                        End If

                        ' The item code check runs after the remark substitution, so a non-empty
                        ' ItemCode wins over both the item name and the menu remark.
                        If gvKPPrintItemCode = "Y" Then
                            vSQL = "Select * FROM MENUITEM"
                            vSQL = vSQL & " WHERE TypeNo = " & vTypeNo
                            vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName)
                            rs = FitsDB.goFC.Execute(vSQL)
                            vItemcode = ""
                            If Not rs.EOF Then
                                vItemcode = rs("ItemCode") & ""
                                If vItemcode <> "" Then
                                    vPrintName = vItemcode
                                End If
                            End If
                        End If

                        ' Set parts S2/S3/SX are indented with " -", and add-ons A1/T1/AN/TN are
                        ' wrapped as " -(name)" and left out of the item count. For example, an S1
                        ' with quantity 2, two S2 parts with quantity 1 each and one A1 count as
                        ' 4.
                        Select Case mvItemType
                            Case "S1", "SN"
                                vCustTotalUnit = vCustTotalUnit + 1
                                vLastSubTotal = vLastSubTotal + vLastQty
                            Case "S2", "S3", "SX"
                                vCustTotalUnit = vCustTotalUnit + 1
                                vPrintName = " -" & vPrintName
                                vLastSubTotal = vLastSubTotal + vLastQty
                            Case "A1", "T1", "AN", "TN"
                                vPrintName = " -(" & vPrintName & ")"
                            Case Else
                                vCustTotalUnit = vCustTotalUnit + 1
                                vLastSubTotal = vLastSubTotal + vLastQty
                        End Select

                        ' The price cap goes before the name as "cap*name" on KPAlertQty slips and
                        ' after it as "name-cap" on the other forms. The market-price cap also
                        ' appends the unit price in brackets.
                        If vPriceCap <> "" Then
                            If KPortFORM = "KPAlertQty" Then
                                vPrintName = vPriceCap & "*" & vPrintName
                            Else
                                vPrintName = vPrintName & "-" & vPriceCap
                            End If
                            Select Case vPriceCap
                                Case _T("時價")
                                    vPrintName = vPrintName & "(" & vItemPrice & ")"

                                Case _T("[換]")

                                    ' For the change-item cap, when mvKPChangeItemRed is "Y", a
                                    ' notice line is printed in the red font before the row, and
                                    ' vRED is set so the font is reset after the row.
                                    If mvKPChangeItemRed = "Y" Then
                                        vsp.FontName = "8 cpi (RED)"
                                        vsp.FontSize = 12
                                        vsp.CtlText = _T("  ..<<換菜>>.. ") & vbNewLine

                                        vsp.FontName = "Arial"
                                        vsp.FontSize = gvKPFontSize
                                        vRED = True

                                    End If
                            End Select
                        End If

                        vPrintName = vPrintName & vMemo

                        ' A row with amount 0 but a non-zero price gets the complimentary marker.
                        If mvAmt = 0 And vItemPrice <> 0 Then
                            vPrintName = vPrintName & _T("[招]")
                        End If

                        vStr = ""
                        ' Positive quantities build "name -[remark]|qty". For example, "Noodle"
                        ' with quantity 2 and remark "mild" gives "Noodle -[mild]|2". A name
                        ' ending in "!R", or any quantity above 1 when mvKPItemRed2 is "Y", gets
                        ' the red-font blank line before it.
                        If ValFS(vLastQty) > 0 Then
                            'Check Item String if "!R" then Red
                            If RightFS(vItemName, 2) = "!R" Then
                                vsp.FontName = "8 cpi (RED)"
                                vsp.FontSize = 12
                                vsp.CtlText = "          " & vbNewLine
                                vsp.CurrentY = vsp.CurrentY - 250
                                vsp.FontName = "Arial"
                                vsp.FontSize = gvKPFontSize
                                vRED = True
                            Else
                                If mvKPItemRed2 = "Y" And ValFS(vLastQty) > 1 Then
                                    vsp.FontName = "8 cpi (RED)"
                                    vsp.FontSize = 12
                                    vsp.CtlText = "        " & vbNewLine
                                    vsp.CurrentY = vsp.CurrentY - 300
                                    vsp.FontName = "Arial"
                                    vsp.FontSize = gvKPFontSize
                                    vRED = True
                                End If
                            End If

                            If vItemRemark = "" Then
                                vStr = vPrintName
                            Else
                                vStr = vPrintName & " -[" & vItemRemark & "]"
                            End If

                            vStr = vStr & "|" & vLastQty
                        Else
                            ' Zero or negative quantities print a notice line in the red font and
                            ' show the returned amount as a positive number. For example, quantity
                            ' -2 with no cap or remark gives "name 退2份|退".
                            vCustTotalUnit = vCustTotalUnit - 1
                            vsp.FontName = "8 cpi (RED)"
                            vsp.FontSize = 12
                            vsp.CtlText = _T("  ..<<通知>>.. ") & vbNewLine
                            vRED = True
                            If vItemRemark = "" Then
                                If vPriceCap <> "" Then
                                    vStr = vPrintName & _T(" 退") & vLastQty * -1 & vPriceCap & _T("|退")
                                Else
                                    vStr = vPrintName & _T(" 退") & vLastQty * -1 & _T("份") & _T("|退")
                                End If
                            Else

                                If vPriceCap <> "" Then
                                    vStr = vPrintName & "<" & vItemRemark & ">" & _T(" 退") & vLastQty * -1 & vPriceCap & _T("|退")
                                Else
                                    vStr = vPrintName & "<" & vItemRemark & ">" & _T(" 退") & vLastQty * -1 & _T("份") & _T("|退")
                                End If
                            End If
                            vsp.FontName = "Arial"
                            vsp.FontSize = gvKPFontSize
                        End If

                        ' A row with both quantity and amount at 0 replaces the text built above
                        ' with the rush marker, after the red notice line above has already been
                        ' printed.
                        If vLastQty = 0 And mvAmt = 0 Then
                            vStr = vPrintName & " " & vLastQty & _T("份") & _T("|快")
                        End If
                        ' "ORDER" adds the amount as a third cell. "KPAlertQty" rebuilds the row
                        ' with the quantity in the first cell and the name in the second, adding "
                        ' *" after the quantity for the "SET" cap. Other forms just close the row
                        ' with ";".
                        Select Case KPortFORM
                            Case "ORDER"
                                vStr = vStr & "|" & mvAmt & ";"
                            Case "KPAlertQty"
                                If (ValFS(vLastQty) > 0) Then
                                    If vPriceCap = "SET" Then
                                        vItemUnit = " *"
                                    Else
                                        vItemUnit = ""
                                    End If
                                    If vItemRemark = "" Then
                                        vStr = vLastQty & vItemUnit & "|" & vPrintName & ";"
                                    Else
                                        vStr = vLastQty & vItemUnit & "|" & vPrintName & " <" & vItemRemark & ">" & ";"
                                    End If
                                Else
                                    If vItemRemark = "" Then
                                        vStr = _T("退!|") & vPrintName & _T(" 退") & vLastQty * -1 & _T("份") & ";"
                                    Else
                                        vStr = _T("退!|") & vPrintName & "<" & vItemRemark & ">" & _T(" 退") & vLastQty * -1 & _T("份") & ";"
                                    End If
                                End If
                                If vLastQty = 0 And mvAmt = 0 Then
                                    vStr = _T("快!|") & vItemName & " " & vLastQty & _T("份") & ";"
                                End If
                            Case Else
                                vStr = vStr & ";"
                        End Select

                        vsp.AddTable(vColumn, "", vStr)

                        'Restore vItemName Color
                        If vRED = True Then
                            vsp.FontName = "8 cpi"
                            vsp.FontSize = 12
                            vsp.CtlText = "          " & vbNewLine
                            vsp.CurrentY = vsp.CurrentY - 300
                            vsp.FontName = "Arial"
                            vsp.FontSize = gvKPFontSize
                            vRED = False
                        End If
                        'Print Temp Total
                        vLastSubSum = vLastSubSum + mvAmt
                        ' Looks ahead and takes in the add-on rows (A1/T1/AN/TN) that directly
                        ' follow. They are joined into one string such as "-Egg*2 Rice-less ",
                        ' where a quantity is shown only above 1. The first other row is stepped
                        ' back to, so the outer MoveNext reaches it. At EOF the cursor goes back
                        ' to the last row, so that MoveNext ends the loop.
                        vSeqNo = "-"
                        Do While Not iRs.EOF
                            iRs.MoveNext()
                            If iRs.EOF Then
                                iRs.MoveLast()
                                Exit Do
                            Else
                                vSubType = iRs("ItemType") & ""
                                Select Case vSubType
                                    Case "A1", "T1", "AN", "TN"
                                        vItemQty = ValFS(iRs("Qty") & "")
                                        vAddRemark = iRs("Remark") & ""
                                        If vAddRemark <> "" Then
                                            vAddRemark = "-" & vAddRemark
                                        End If
                                        If vItemQty > 1 Then
                                            vSeqNo = vSeqNo & iRs("ItemName") & "*" & vItemQty & vAddRemark & " "
                                        Else
                                            vSeqNo = vSeqNo & iRs("ItemName") & vAddRemark & " "
                                        End If
                                    Case Else
                                        iRs.MovePrevious()
                                        Exit Do
                                End Select
                            End If
                        Loop
                        If vSeqNo <> "-" Then
                            ' The joined add-ons print as one indented row, with empty first and
                            ' last cells, under their main item.
                            vsp.AddTable("<200|<3100|350", "", "|" & vSeqNo & "|;")
                        End If
                    End If
                End If
NextItem:
                iRs.MoveNext()
            Loop

            vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, mvWidth, vsp.CurrentY)
            vsp.CurrentY = vsp.CurrentY + 100

            '20111220 Add
            vsp.LineSpacing = 120
            vsp.SpaceBefore = 100
            vsp.FontName = _T("細明體")
            vsp.FontSize = 12
            vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop
            If ValFS(vo.CustTotal & "") > 0 Then
                vStr = _T("人數: ") & vo.CustTotal
            Else
                vStr = ""
            End If

            ' The footer puts "[共N項]" (N is vLastSubTotal) in a 12-character left field and the
            ' customer count, when positive, in a 12-character right field.
            vStr = FixLenLeft(_T("[共") & vLastSubTotal & _T("項") & "]", 12) & FixLenRight(vStr, 12)
            vsp.Paragraph = vStr
            'Print Item Page
            If RightFS(vSlipMsg, 1) = "*" Then
                vSQL = " SELECT PriceCap, Sum(Qty) as SumQty "
                vSQL = vSQL & " From ORDERI"
                vSQL = vSQL & " WHERE OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND OPDate Is Null"
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(ItemName, 1) <> '^' "
                vSQL = vSQL & "   GROUP By PriceCap "
                rs = FitsDB.goFC.Execute(vSQL)
                Do While Not rs.EOF
                    rs.MoveNext()
                Loop
            End If

            ' The "C" in the "control" font is sent only while the bell flag is still False. The
            ' flag is then set True, so later steps start from the suppressed state.
            If mvBELL_FLAG = False Then
                vsp.FontName = "control"
                vsp.CtlText = "C"
            End If
            mvBELL_FLAG = True

            vsp.EndDoc()

            If mvLogMode = "Y" Then
                vMsg = vsp.DocName
                WriteLog(vMsg, pvPrinter & ".log")
            End If

            vsp.DocName = App.EXEName

            vNoPrint = "Y"

        End If


' Reached after the list slip or directly from the list check; the item slips below still use the
' header, area and take-out values set before the jump.
PrintItem:

        'Print No Bell item
        If pvPrintItem <> "Y" Then
            PrintKPort = True
            Exit Function
        Else
            If pvPrinter = "CPrinter" Then
                mvBELL_FLAG = True
            End If

            ' When mvTakeOutNoSlip is "Y", take-out orders get no item slips, though their list
            ' slip may already have printed.
            If mvTakeOutNoSlip = "Y" Then
                If vGArea = True Then
                    PrintKPort = True
                    GoTo ErrorExit
                End If
            End If


            'Add KSMark
            vKSCount = "0"
            vKSeqNo = ""

            ' In "ITEM" mode, rows are grouped by store, order user, time, type, menu item, price
            ' fields, remark and KSMark, with Qty summed. Each group gets one slip and one slip
            ' number.
            If mvSortByType = "ITEM" Then '2016新增
                vSQL = "Select i.StoreID, i.OrderUserID, i.OrderTime ,i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark , i.KSMark , Sum(Qty) as Qty , sum(Amt) as Amt "
                vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND i.KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "
                vSQL = vSQL & " Group by i.StoreID, i.OrderUserID, i.OrderTime , i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark , i.KSMark"
                vSQL = vSQL & " Order By i.StoreID, i.OrderUserID, i.OrderTime , i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
                iRs = FitsDB.goFC.ExecuteSet(vSQL)
                Do While Not iRs.EOF
                    vKSCount = vKSCount + 1
                    vClass = iRs("RefKPType") & ""
                    vItemName = iRs("ItemName") & ""
                    mvItemType = iRs("ItemType") & ""
                    vLastQty = ValFS(iRs("Qty") & "")
                    vKSMark = iRs("KSMark") & ""
                    vServType = iRs("ServType") & ""
                    If vItemName = "------" Or vItemName = "---" Then
                        GoTo NextItemRow
                    End If
                    vRemark = LeftFS(iRs("Remark") & "", 1)
                    If mvKPFire <> "" _
                        And vRemark = "^" Then
                        GoTo NextItemRow
                    End If
                    vKSCount = vKSCount + 1

                    ' The slip counter key is "S" plus the port from its second character, so port
                    ' "K01" counts under "S01". Ports longer than 4 characters use their last 4
                    ' characters, with the last 6 characters of gvNoByDate plus "KS".
                    If vKSMark = "" Then 'No Update.
                        If Len(pvKPort) <= 4 Then
                            vCrsNo = "S" & Mid(pvKPort, 2)
                            vAUTO = gvNoByDate
                        Else
                            vCrsNo = RightFS(pvKPort, 4)
                            vAUTO = RightFS(gvNoByDate, 6) & "KS"
                        End If
                        vKSeqNo = "0"   ' passed ByRef as an Integer: "" or "補.." would not convert
                        If FitsDB.goFC.GetNextXXNo(vCrsNo, vAUTO, vKSeqNo, mvAuto) = False Then
                            ' A failed number request leaves 0, which is padded to "0000" on the
                            ' slip.
                            vKSeqNo = 0
                        End If
                        vKSeqNo = FormatFS(vKSeqNo, "0000")
                    Else
                        ' An existing KSMark marks a reprint. The slip number is the stored mark
                        ' with the reprint prefix, and an application log entry names the order,
                        ' item and row number.
                        vKSeqNo = _T("補") & vKSMark
                        vMsg = iRs("OrderPID") & ":" & iRs("ItemName") & "(" & iRs("RNo") & ")"
                        WriteAPLog("BKKPortSrv", _T("補印菜條"), vMsg)
                    End If
                    ' A slip is printed in red for take-out orders, or for take-out service type
                    ' rows, when mvKPTakeOutRED is "Y". In this mode it is also red for negative
                    ' quantities, for remarks starting with "!" and for names ending in "!R".
                    vTakeOut = False
                    If vGArea = True Then
                        If mvKPTakeOutRED = "Y" Then
                            vTakeOut = True
                        End If
                    Else
                        Select Case vServType
                            Case _T("外帶")
                                If mvKPTakeOutRED = "Y" Then
                                    vTakeOut = True
                                End If
                        End Select
                    End If

                    If RightFS(vItemName, 2) = "!R" Then
                        vRemark = "!"
                    End If

                    If vLastQty < 0 Then
                        vTakeOut = True
                    Else
                        If LeftFS(vRemark, 1) = "!" Then vTakeOut = True
                    End If


                    If vDESC = "RED" _
                        Or vTakeOut = True Then
                        ' The third argument is 0 here because grouped slips are never split; the
                        ' split loop in the other branch passes 1 up to the quantity.
                        PrintKPortRed(iRs, vKSeqNo, 0, vo.CustTotal, vSlipMsg)
                    Else
                        PrintKPortShortSize(iRs, vKSeqNo, 0, vo.CustTotal, vSlipMsg)
                    End If

                    ' Only newly numbered groups are written back. Grouped rows carry no RNo, so
                    ' the update matches the rows by the group's column values and their current
                    ' KSMark.
                    If LeftFS(vKSeqNo, 1) <> _T("補") Then
                        'Update ORDERI.KSMark
                        vSQL = "UPDATE ORDERI SET KSMark = " & QuotStr(vKSeqNo)
                        vSQL = vSQL & " WHERE OrderPID = " & QuotStr(pvOrderPID)
                        vSQL = vSQL & "   AND OPDate Is Null"
                        vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime)
                        vSQL = vSQL & "   AND KPort = " & QuotStr(pvKPort)
                        vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName)
                        vSQL = vSQL & "   AND KSMark = " & QuotStr(vKSMark)
                        vSQL = vSQL & "   AND ItemType = " & QuotStr(mvItemType)
                        vSQL = vSQL & "   AND ServType = " & QuotStr(vServType)
                        vSQL = vSQL & "   AND Price = " & ValFS(iRs("Price") & "")
                        vSQL = vSQL & "   AND RefKPType = " & QuotStr(iRs("RefKPType") & "")
                        vSQL = vSQL & "   AND Remark = " & QuotStr(iRs("Remark") & "")
                        FitsDB.goFC.Execute(vSQL, vRecAffected)
                    End If

NextItemRow:

                    iRs.MoveNext()
                Loop
            Else
                ' When the list part ran with a sort mode, the recordset holds grouped or
                ' re-ordered rows. The raw ListNO-ordered rows, which carry RNo and KSMark, are
                ' read again for the slips.
                If mvSortByType <> "" And pvPrintList = "Y" Then

                    vSQL = " SELECT *"
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " WHERE OrderPID = " & QuotStr(pvOrderPID)
                    vSQL = vSQL & "   AND OPDate Is Null"
                    vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime)
                    vSQL = vSQL & "   AND KPort = " & QuotStr(pvKPort)
                    vSQL = vSQL & "   AND Left(ItemName, 1) <> '^' "
                    vSQL = vSQL & "   ORDER BY ListNO"
                    iRs = FitsDB.goFC.ExecuteSet(vSQL)
                End If
                ' Rewinds because the list loop, when it ran, left the cursor at EOF.
                iRs.MoveFirst()
                Do While Not iRs.EOF

                    vItemName = iRs("ItemName") & ""
                    mvItemType = iRs("ItemType") & ""
                    vLastQty = ValFS(iRs("Qty") & "")

                    vRNo = iRs("RNo") & ""
                    vKSMark = iRs("KSMark") & ""
                    vServType = iRs("ServType") & ""

                    ' When mvBELL_ALL is "Y", the bell flag is cleared for each row again, even
                    ' after "CPrinter" set it above.
                    If mvBELL_ALL = "Y" Then
                        mvBELL_FLAG = False
                    End If

                    If vItemName = "------" Or vItemName = "---" Then
                        GoTo NextSlipRow
                    End If

                    ' When mvKPReturnNoSlip is "Y", returned items (negative quantity) get no
                    ' slip.
                    If vLastQty < 0 Then
                        If mvKPReturnNoSlip = "Y" Then
                            GoTo NextSlipRow
                        End If

                    End If

                    vRemark = LeftFS(iRs("Remark") & "", 1)

                    If mvKPFire <> "" _
                        And vRemark = "^" Then
                        GoTo NextSlipRow
                    End If

                    If RightFS(vItemName, 2) = "!R" Then 'Check Item String if "!R" then Red
                        vRemark = "!"
                    End If

                    vKSCount = vKSCount + 1

                    ' A new number is written to this row by RNo before the slip prints, so a
                    ' repeated call finds the mark and prints a reprint instead of drawing another
                    ' number.
                    If vKSMark = "" Then 'No Update.
                        If Len(pvKPort) <= 4 Then
                            vCrsNo = "S" & Mid(pvKPort, 2)
                            vAUTO = gvNoByDate
                        Else
                            vCrsNo = RightFS(pvKPort, 4)
                            vAUTO = RightFS(gvNoByDate, 6) & "KS"
                        End If
                        vKSeqNo = "0"   ' passed ByRef as an Integer: "" or "補.." would not convert
                        If FitsDB.goFC.GetNextXXNo(vCrsNo, vAUTO, vKSeqNo, mvAuto) = False Then
                            vKSeqNo = 0
                        End If
                        vKSeqNo = FormatFS(vKSeqNo, "0000")

                        'Update ORDERI.KSMark
                        vSQL = "UPDATE ORDERI SET KSMark = " & QuotStr(vKSeqNo)
                        vSQL = vSQL & " WHERE RNo = " & ValFS(vRNo)
                        FitsDB.goFC.Execute(vSQL, vRecAffected)

                        ' Applied after the update, so the stored mark keeps four digits while the
                        ' slip shows "-C" and the last two, for example "0042" prints as "-C42".
                        Select Case gvHideTimeMark
                            Case "Y", "P"
                                vKSeqNo = "-C" & RightFS(vKSeqNo, 2)
                        End Select
                    Else
                        vKSeqNo = _T("補") & vKSMark
                        vMsg = iRs("OrderPID") & ":" & iRs("ItemName") & "(" & iRs("RNo") & ")"
                        WriteAPLog("BKKPortSrv", _T("補印菜條"), vMsg)

                    End If

                    ' A row is split into one slip per unit when its quantity is above 1: S1/SN
                    ' when gvKPSplitS1item is "Y", S2/S3/SX when gvKPSplitS2item is "Y", and PS
                    ' always. For example, quantity 3 prints three slips numbered 1 to 3.
                    vSplitS1Item = False
                    Select Case mvItemType
                        Case "S1", "SN"
                            If gvKPSplitS1item = "Y" Then
                                If vLastQty > 1 Then
                                    vSplitS1Item = True
                                End If
                            End If
                        Case "S2", "S3", "SX"
                            If gvKPSplitS2item = "Y" Then
                                If vLastQty > 1 Then
                                    vSplitS1Item = True
                                End If
                            End If
                        Case "PS"
                            If vLastQty > 1 Then
                                vSplitS1Item = True
                            End If
                    End Select

                    ' For take-out orders, or take-out service rows, splitting is turned off
                    ' unless mvKPTakeOutSplit is "Y", and red is set when mvKPTakeOutRED is "Y".
                    vTakeOut = False
                    If vGArea = True Then
                        If mvKPTakeOutSplit <> "Y" Then
                            vSplitS1Item = False
                        End If
                        If mvKPTakeOutRED = "Y" Then
                            vTakeOut = True
                        End If
                    Else
                        Select Case vServType
                            Case _T("外帶")
                                If mvKPTakeOutSplit <> "Y" Then
                                    vSplitS1Item = False
                                End If
                                If mvKPTakeOutRED = "Y" Then
                                    vTakeOut = True
                                End If
                        End Select
                    End If

                    ' A remark starting with "!", or a name ending in "!R" (mapped to "!" above),
                    ' always prints red. In this branch a negative quantity alone does not.
                    If LeftFS(vRemark, 1) = "!" Then
                        vTakeOut = True
                    End If

                    If vSplitS1Item = True Then
                        For i = 1 To vLastQty
                            If vDESC = "RED" _
                                Or vTakeOut = True Then
                                PrintKPortRed(iRs, vKSeqNo, i, vo.CustTotal, vSlipMsg)
                            Else
                                PrintKPortShortSize(iRs, vKSeqNo, i, vo.CustTotal, vSlipMsg)
                            End If
                        Next
                    Else
                        If vDESC = "RED" _
                            Or vTakeOut = True Then
                            PrintKPortRed(iRs, vKSeqNo, 0, vo.CustTotal, vSlipMsg)
                        Else
                            PrintKPortShortSize(iRs, vKSeqNo, 0, vo.CustTotal, vSlipMsg)
                        End If
                    End If
NextSlipRow:
                    iRs.MoveNext()
                Loop

            End If

        End If

        ' Every path that finishes the list or item part without an early exit reports success.
        PrintKPort = True

ErrorExit:
        Exit Function

ErrorHandler:
        ' Errors are recorded under this function's name, and control returns to the statement
        ' after the one that failed.
        ErrorSave("PrintKPort")
        Resume Next

    End Function

End Class
