' Prints one order's kitchen or drink ticket on the form's vsp print control. Print_KList either
' passes the whole job to Print_KListESC when the registry setting for that ticket type is "Y", or
' does the printing itself. In that case it reads the order header, adds any linked tables to the
' remark, and reads the order item rows. It then lays out a header, one table row per item with
' its add-ons on an indented line, a footer with count, total and date, and an optional bell code.
' Every query goes through poFC when it is given, else through goFC. Option Compare Text makes the
' string tests on settings case-insensitive, so "y" counts as "Y".
Option Compare Text

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True once a ticket is printed, and also when the order has no matching items.
    ''' Returns False when the header is missing or an error occurs. On the ESC path it returns
    ''' Print_KListESC's result unchanged.
    ''' </summary>
    Public Function Print_KList(ByVal pvOrderPID As String, ByVal pvOrderTime As String, ByVal pvKPortPrinter As String, Optional ByVal pbKPTypeB As Boolean = False, Optional ByVal psOrderDate As String = "", Optional ByVal poFC As FitsConnection = Nothing) As Boolean
        ' Any runtime error jumps to ErrorHandler, which reports the function name plus the
        ' current sStage.
        On Error GoTo ErrorHandler
        Dim rc As Boolean = False
        ' Lets pending window messages run before the printer is tied up.
        DoEvents()
        Dim oRS As FitsRS, oRS2 As FitsRS
        Dim sMsg As String
        Dim oOrderH As ORDERH
        Dim dAmt As Decimal

        Dim vAreaName As Object
        Dim vRemark As Object
        Dim vStoreID As Object
        Dim vItemName As String
        Dim vItemType As Object
        Dim vQty As Decimal
        Dim vPriceCap As String
        Dim vSTableName As Object
        Dim vPrice As Object
        Dim vTotCpy As Object
        Dim vRows As Object
        Dim vRowNo As Object
        Dim vSaved As Object
        Dim vStdAmt As Object
        Dim vOldStoreID As Object
        Dim p_OLD_FLNO As Object
        Dim sRemark As String
        Dim sOItemType As String
        Dim sOPriceCap As String
        Dim sPOItemName As String
        Dim nOItemQty As String

        '20140713 add Begin
        Dim vOrderUserID As Object
        '20140713 add end
        Dim sTitle As Object
        Dim sStage As String

        Dim sPrinter As String = pvKPortPrinter

        Dim sKPOpenESC As String
        Dim sKPListFont10 As String

        ' The ESC switch is read from a separate key per ticket type: PrintOBESC for drinks and
        ' PrintOKESC for kitchen.
        If pbKPTypeB Then
            sKPOpenESC = GetSetting("AP7", "KP", "PrintOBESC", "")
        Else
            sKPOpenESC = GetSetting("AP7", "KP", "PrintOKESC", "")
        End If
        If sKPOpenESC = "Y" Then
            rc = Print_KListESC(pvOrderPID, pvOrderTime, sPrinter, pbKPTypeB, Nothing)
        Else

            ' Each sStage value is added to the error report, so it must be set before the step it
            ' names.
            sStage = ".00"

            vsp.Device = sPrinter

            ' A True mvBELL_FLAG suppresses the control-font "C" sent just before EndDoc. It is
            ' set by the NoBell setting or by a printer named exactly "CPrinter".
            If GetSetting("AP7", "KP", "NoBell", "") = "Y" Then
                mvBELL_FLAG = True
            Else
                If sPrinter = "CPrinter" Then
                    mvBELL_FLAG = True
                Else
                    mvBELL_FLAG = False
                End If
            End If

            oOrderH = New ORDERH

            ' With no psOrderDate only open orders match (OPDate null); otherwise the header is
            ' matched on OrderDate.
            vSQL=" SELECT *"
            vSQL=vSQL & " From ORDERH "
            If psOrderDate = "" Then
                vSQL=vSQL & " Where OPDate Is Null "
            Else
                vSQL=vSQL & " Where OrderDate = " & goFC.QuotDate(psOrderDate) & ""
            End If
            vSQL=vSQL & "   AND OrderPID = " & QuotStr(pvOrderPID)
            If poFC Is Nothing Then
                oRS = goFC.Execute(vSQL)
            Else
                oRS = poFC.Execute(vSQL)
            End If
            ' A missing header shows a message and skips printing with rc still False.
            If oRS.EOF Then
                sMsg=_T("無法讀取點單資料")
                frmMsg.ShowMsg(sMsg, "", False)
                GoTo SkipPrint
            End If

            sStage = ".01"
            ' CInt of an empty AreaNo fails and sends control to the error handler at stage ".01".
            oOrderH.AreaNo = CInt(oRS("AreaNo") & "")
            oOrderH.CheckNo = oRS("CheckNo") & ""
            oOrderH.BillTime = oRS("BillTime") & ""
            oOrderH.CustTotal = oRS("CustTotal")
            oOrderH.OPDate = oRS("OPDate")
            oOrderH.OrderDate = oRS("OrderDate")
            oOrderH.OrderPID = oRS("OrderPID")
            oOrderH.TblName = oRS("TblName")
            oOrderH.TblNo = oRS("TblNo")
            oOrderH.TblSeq = oRS("TblSeq")
            oOrderH.UserID = oRS("UserID")
            oOrderH.ServID = oRS("ServID") & ""
            oOrderH.FileDate = oRS("FileDate") & ""
            oOrderH.UpdDate = oRS("UpdDate") & ""

            sStage = ".02"
            vRemark = oRS("Remark") & ""

            ' A remark starting with this three-character label marks a host table. Every open
            ' order whose Remark is the other label plus this TblName has its table name appended.
            ' Example: remark "X" with linked tables "12" and "15" becomes "X/12/15".
            If LeftFS(vRemark, 3) = _T("桌數:") Then
                vSQL="SELECT TblName, OrderPID, OrderAmt "
                vSQL=vSQL & " From OrderH "
                vSQL=vSQL & " WHERE OPDate is NULL "
                vSQL=vSQL & "   AND Remark = " & QuotStr(_T("主:") & oOrderH.TblName)
                ' Sorting by area and table number fixes the order in which linked table names are
                ' appended.
                vSQL=vSQL & " order by areano , tblno "
                If poFC Is Nothing Then
                    oRS = goFC.Execute(vSQL)
                Else
                    oRS = poFC.Execute(vSQL)
                End If
                Do Until oRS.EOF
                    vRemark = vRemark & "/" & oRS("TblName")
                    oRS.MoveNext()
                Loop
            End If


            sStage = ".03"
            vSQL="Select * From TBLAREA"
            vSQL=vSQL & " WHERE AreaNo = " & CStr(oOrderH.AreaNo)
            If poFC Is Nothing Then
                oRS = goFC.Execute(vSQL)
            Else
                oRS = poFC.Execute(vSQL)
            End If
            If Not oRS.EOF Then
                vAreaName = oRS("Remark") & ""
            End If

            sStage = ".10"

            ' This is the default item query, used unless mvSortByType or gvCustApp replace it
            ' below.
            vSQL=" SELECT *"
            vSQL=vSQL & " From ORDERI"
            If psOrderDate = "" Then
                vSQL=vSQL & " Where OPDate Is Null "
            Else
                vSQL=vSQL & " Where OrderDate = " & QuotStr(psOrderDate)
            End If
            vSQL=vSQL & "   AND OrderPID = " & QuotStr(pvOrderPID)
            ' Kitchen tickets take RefKPType starting with K or equal to AK. Drink tickets take
            ' any RefKPType starting with B.
            If Not pbKPTypeB Then
                'Kitchen
                vSQL=vSQL & "   AND ( RefKPType like 'K%' "
                vSQL=vSQL & "     OR RefKPType = 'AK' ) "
            Else
                'Cold Drink
                vSQL=vSQL & "   AND RefKPType like 'B%'  "
            End If
            ' Rows whose KPort equals this label, names starting with "^" and names ending with
            ' ".." are never printed.
            vSQL=vSQL & "   AND KPort <>  " & QuotStr(_T("補單"))
            vSQL=vSQL & "   AND not ( ItemName like '^%' ) "
            vSQL=vSQL & "   AND not ( itemname like '%..' ) "
            ' Without an order time every round of the order prints, sorted by FileDate then
            ' ListNo; with one, only that round prints.
            If pvOrderTime = "" Then
                vSQL=vSQL & "   ORDER BY FileDate, ListNo "
            Else
                vSQL=vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime)
                vSQL=vSQL & "   ORDER BY ListNO"
            End If
            ' "Y" replaces the query with a grouped one that sums Qty and Amt per identical item
            ' line. The join to MenuItem lets it sort by ItemNo, and rows of one StoreID stay
            ' together for the separator logic below. Its drink filter is exactly 'B', not a
            ' prefix.
            If mvSortByType = "Y" Then
                vSQL="Select i.TypeNo, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
                vSQL=vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
                vSQL=vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL=vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL=vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                If psOrderDate = "" Then
                    vSQL=vSQL & "   AND i.OPDate Is Null"
                Else
                    vSQL=vSQL & "   And i.OrderDate = " & goFC.QuotDate(psOrderDate) & ""
                End If
                vSQL=vSQL & "   AND i.KPort <>  " & QuotStr(_T("補單"))
                vSQL=vSQL & "   AND NOT ( i.ItemName like '^%' ) "
                vSQL=vSQL & "   AND not ( i.itemname like '%..' ) "
                If Not pbKPTypeB Then
                    'Kitchen
                    vSQL=vSQL & "   AND ( i.RefKPType like 'K%' "
                    vSQL=vSQL & "     OR i.RefKPType = 'AK' ) "
                Else
                    'Cold Drink
                    vSQL=vSQL & "   AND i.RefKPType = 'B'  "
                End If
                If pvOrderTime = "" Then
                Else
                    vSQL=vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                End If
                vSQL=vSQL & " Group by i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
                vSQL=vSQL & " Order By i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
            ElseIf mvSortByType = "T" Then
                vSQL="Select i.* "
                vSQL=vSQL & " From ORDERI i  "
                vSQL=vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                If psOrderDate = "" Then
                    vSQL=vSQL & "   AND i.OPDate Is Null"
                Else
                    vSQL=vSQL & "   AND i.OrderDate = " & goFC.QuotDate(psOrderDate)
                End If
                vSQL=vSQL & "   AND i.KPort <>  " & QuotStr(_T("補單"))
                vSQL=vSQL & "   AND NOT ( i.ItemName like '^%' ) "
                If Not pbKPTypeB Then
                    'Kitchen
                    vSQL=vSQL & "   AND ( i.RefKPType like 'K%' "
                    vSQL=vSQL & "     OR i.RefKPType = 'AK' ) "
                Else
                    'Cold Drink
                    vSQL=vSQL & "   AND i.RefKPType = 'B'  "
                End If
                If pvOrderTime = "" Then
                Else
                    vSQL=vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                End If
                vSQL=vSQL & " Order By i.TypeNo, i.ListNo"
            End If

            ' For this gvCustApp value the query is replaced whatever pbKPTypeB says. It selects
            ' kitchen rows plus rows whose RefKPType equals the printer name.
            If gvCustApp = "RENRAZO" Then
                vSQL="Select i.* "
                vSQL=vSQL & " From ORDERI i  "
                vSQL=vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                If psOrderDate = "" Then
                    vSQL=vSQL & "   AND i.OPDate Is Null"
                Else
                    vSQL=vSQL & "   AND i.OrderDate = " & goFC.QuotDate(psOrderDate)
                End If
                vSQL=vSQL & "   AND i.KPort <>  " & QuotStr(_T("補單"))
                vSQL=vSQL & "   AND NOT ( i.ItemName like '^%' ) "
                vSQL=vSQL & "   AND ( i.RefKPType like 'K%' "
                vSQL=vSQL & "     OR i.RefKPType = " & QuotStr(pvKPortPrinter) & ") "
                If pvOrderTime = "" Then
                Else
                    vSQL=vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                End If
                vSQL=vSQL & " Order By i.TypeNo, i.ListNo"
                sStage = ".10_RENRAZO"
            End If
            ' oRS2 must support MovePrevious and MoveLast, which the add-on scan inside the item
            ' loop relies on.
            If poFC Is Nothing Then
                oRS2 = goFC.ExecuteSet(vSQL)
            Else
                oRS2 = poFC.ExecuteSet(vSQL)
            End If
            ' No matching items counts as success: rc is True and nothing prints.
            If oRS2.EOF Then
                sStage = ".11"
                rc = True
                GoTo SkipPrint
            End If
            ' The staff ID on the header comes from the first item row only.
            vOrderUserID=oRS2("OrderUserID") & ""
            sStage = ".12"

            If pbKPTypeB = False Then
                sKPListFont10 = _T("[菜口單]")
            Else
                sKPListFont10 = _T("[飲料單]")
            End If

            ' The print job name combines ticket label, printer, order ID and order time.
            vsp.DocName = sKPListFont10 & "_" & _T("出單機") & ":" & sPrinter & "_" & _T("桌次") & "_" & oOrderH.OrderPID & "] @" & pvOrderTime
            vsp.StartDoc()
            vsp.FontName = "Arial"

            ' msPrintNoSeqNo "Y" prints the table name in the title instead of the order ID.
            If msPrintNoSeqNo = "Y" Then
                vSTableName=oOrderH.TblName
            Else
                vSTableName=pvOrderPID
            End If

            sStage = ".15"
            With vsp
                ' In the AddTable strings below, "#" separates columns and ";" ends a row, so
                ' vTotCpy and vRows are built with these two marks.
                .TableSep="#;"
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
                ' A zero configured top margin falls back to mvYLT plus 100.
                If miKPListTopMargin = 0 Then
                    .CurrentY = mvYLT + 100
                Else
                    .CurrentY = miKPListTopMargin
                End If
                .CurrentX = mvXLT
                .FontSize = 17
                .FontBold = False
                .Paragraph = sKPListFont10 & " " & vSTableName
                ' The remark, including any linked tables, prints on its own smaller line wrapped
                ' in dots.
                If vRemark <> "" Then
                    .LineSpacing = 110
                    .FontSize = 11
                    .CurrentY = .CurrentY + 30
                    vRows = "   ." & vRemark & "."
                    .Paragraph = vRows
                End If

                sStage = ".21"

                .FontSize = 12
                .LineSpacing = 110
                ' Order time is cut to 5 characters and staff ID to 10.
                .Paragraph = _T("點單:") & " " & LeftFS(pvOrderTime, 5) & "    " & _T("人員:") & " " & LeftFS(vOrderUserID, 10)

                .Paragraph = _T("客數:") & " " & oOrderH.CustTotal

                .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                .FontBold = False
                .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
                ' Four layouts exist, with or without an amount column and with quantity first or
                ' last. Each column spec is an alignment mark followed by a width, and vTotCpy is
                ' reused for every item row so columns line up with this header.
                If msPrintKListWithAmt <> "Y" Then
                    If msKPAlertQty = "Y" Then
                        vTotCpy = "^800#<2750" & ";"
                        vRows = _T("數量#      品名;")
                    Else
                        vTotCpy = "<2650#>900"
                        vRows = _T("      品名#數量;")
                    End If
                Else
                    If msKPAlertQty = "Y" Then
                        vTotCpy = "^650#<2050#>880"
                        vRows = _T("數量#      品名#金額;")
                    Else
                        vTotCpy = "<2050#^650#>880"
                        vRows = _T("      品名#數量#金額;")
                    End If
                End If

                .AddTable(vTotCpy, "", vRows)
                .FontBold = False

                .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                .CurrentY = .CurrentY + 100
                .LineSpacing = 110
            End With

            sStage = ".22"

            ' vStdAmt sums printed item amounts, vRowNo counts items, and vSaved sums quantities
            ' of most item types.
            vStdAmt = 0
            vRowNo = 0
            vSaved = 0
            vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
            vsp.FontBold = False
            vsp.FontSize = miKPListFontSize
            p_OLD_FLNO = False
            vStoreID = ""
            vOldStoreID = ""
            Dim bKPListCpyLine As Boolean

            vsp.FontSize = miKPListFontSize

            bKPListCpyLine = False
            ' For this gvCustApp value the item remark goes on its own indented line instead of
            ' inside the title.
            If gvCustApp = "LANRAREL" Then bKPListCpyLine = True
            sStage = ".25"
            Do Until oRS2.EOF
                vStoreID = oRS2("StoreID") & ""
                ' In "S" and "Y" sorts a divider is drawn whenever StoreID changes. No divider
                ' comes before the first row, because vOldStoreID starts empty. Example: stores A,
                ' A, B give one line, drawn before B.
                Select Case mvSortByType
                    Case "S", "Y"
                        If vStoreID <> vOldStoreID And vOldStoreID <> "" Then
                            With vsp
                                .CurrentY = .CurrentY + 100
                                .DrawLine(.MarginLeft, .CurrentY, 3000, .CurrentY)
                                .CurrentY = .CurrentY + 200
                            End With
                        End If
                        vOldStoreID = vStoreID
                End Select

                sStage = ".30"
                vItemName = oRS2("ItemName") & ""
                vItemType = oRS2("ItemType") & ""
                vQty = ValFS(oRS2("Qty") & "")
                dAmt = ValFS(oRS2("Amt") & "")
                vPrice = ValFS(oRS2("Price") & "")
                vPriceCap = oRS2("PriceCap") & ""
                sRemark = oRS2("Remark") & ""

                ' For names ending in ")", a PriceCap equal to either of these two labels is
                ' dropped from the printed title.
                If RightFS(vItemName, 1) = ")" Then
                    Select Case vPriceCap
                        Case _T("例"), _T("小")
                            vPriceCap = ""
                    End Select
                End If

                ' Names ending in "-." are skipped entirely and do not count toward vRowNo.
                If RightFS(vItemName, 2) = "-." Then
                Else
                    sStage = ".31"
                    ' A row named "------" prints a divider and does not count as an item.
                    If vItemName = "------" Then
                        vsp.CurrentY = vsp.CurrentY + 100
                        vsp.DrawLine(vsp.MarginLeft + 100, vsp.CurrentY, 3000, vsp.CurrentY)
                        vsp.CurrentY = vsp.CurrentY + 200
                    Else
                        ' The count is raised before the type check, so S3 rows, which jump
                        ' straight to GetNextRecord, are counted but not printed.
                        vRowNo = vRowNo + 1

                        ' S2/SX names get a leading "〜" and add-on types A and T are wrapped in
                        ' parentheses. These add-on branches only apply when such a row is reached
                        ' directly, for example as the first row, because the scan below normally
                        ' consumes add-ons.
                        Select Case vItemType
                            Case "S1", "SN"
                            Case "S2", "SX"
                                vItemName = "〜" & vItemName
                                vSaved = vSaved + vQty
                            Case "S3"
                                GoTo GetNextRecord
                            Case "A1", "AN"
                                vItemName = " (" & vItemName & ")"
                                vSaved = vSaved + vQty
                            Case "T1", "TN"
                                vItemName = " (" & vItemName & ")"
                            Case Else
                                vSaved = vSaved + vQty
                        End Select

                        sStage = ".32"
                        sTitle = vItemName
                        ' The title is name, then "-PriceCap", then " [remark]". Example: "Soup",
                        ' cap "L", remark "hot", quantity 2 gives "Soup-L [hot]#2;", or "2#Soup-L
                        ' [hot];" with quantity first.
                        If msPrintKListWithAmt <> "Y" Then

                            sStage = ".33"
                            If vPriceCap <> "" Then
                                sTitle = sTitle & "-" & vPriceCap
                            End If
                            If Not bKPListCpyLine And Not sRemark = "" Then
                                sTitle = sTitle & " [" & sRemark & "]"
                            End If
                            vRows = sTitle

                            ' The negative-quantity check comes first, so a returned item never
                            ' also gets the complimentary marker in this layout.
                            If vQty < 0 Then
                                vRows = "[退] " & vRows
                            Else
                                If vPrice > 0 And dAmt = 0 Then vRows = vRows & "[招待]"
                            End If

                            If msKPAlertQty = "Y" Then
                                vRows = vQty & "#" & vRows & ";"
                            Else
                                vRows = vRows & "#" & vQty & ";"
                            End If

                            vsp.AddTable(vTotCpy, "", vRows)
                        Else
                            ' In the amount layout the third column gets the complimentary marker
                            ' when price is positive and amount zero. Failing that it gets the
                            ' return marker for negative quantity, else the amount. Here the
                            ' complimentary marker wins over the return marker.
                            sStage = ".34"

                            If vPriceCap <> "" Then
                                sTitle = sTitle & "-" & vPriceCap
                            End If

                            If Not bKPListCpyLine And Not sRemark = "" Then
                                sTitle = sTitle & "[" & sRemark & "]"
                            End If

                            If msKPAlertQty = "Y" Then
                                vRows = vQty & "#" & sTitle & "#"
                            Else
                                vRows = sTitle & "#" & vQty & "#"
                            End If
                            If vPrice > 0 And dAmt = 0 Then
                                vRows = vRows & _T("[招待]") & ";"
                            ElseIf vQty < 0 Then
                                vRows = vRows & _T("[退單]") & ";"
                            Else
                                vRows = vRows & dAmt & ";"
                            End If
                            vsp.AddTable(vTotCpy, "", vRows)
                        End If
                        sStage = ".35"
                        ' For LANRAREL the remark is printed on its own indented line instead of
                        ' inside the title.
                        If bKPListCpyLine And Not sRemark = "" Then
                            vRows = sRemark
                            vsp.AddTable("<200#<3450;", "", "#" & vRows & ";")
                        End If

                        ' S1/SN items get a little extra space after them.
                        Select Case vItemType
                            Case "S1", "SN"
                                vsp.CurrentY = vsp.CurrentY + 50
                            Case Else
                        End Select

                        sStage = ".36"
                        ' The scan walks forward over following A1/AN/T1/TN rows and joins them
                        ' into one line. A quantity above 1 is shown as "*qty", and a non-empty
                        ' Remark as "-remark". Example: Sauce qty 2 remark "extra" then Salad qty
                        ' 1 gives "-Sauce*2-extra Salad ".
                        sPOItemName = "-"
                        Do Until oRS2.EOF
                            oRS2.MoveNext()
                            If oRS2.EOF Then
                                ' At end of set the cursor is put back on the last row, so the
                                ' outer MoveNext reaches EOF and ends the loop.
                                oRS2.MoveLast()
                                Exit Do
                            End If
                            sStage = ".37"
                            sOItemType = oRS2("ItemType") & ""

                            Select Case sOItemType
                                Case "A1", "AN", "T1", "TN"
                                    nOItemQty = ValFS(oRS2("Qty") & "")
                                    sOPriceCap = oRS2("Remark") & ""
                                    If sOPriceCap <> "" Then sOPriceCap = "-" & sOPriceCap

                                    If nOItemQty > 1 Then
                                        sPOItemName = sPOItemName & oRS2("ItemName") & "*" & nOItemQty & sOPriceCap & " "
                                    Else
                                        sPOItemName = sPOItemName & oRS2("ItemName") & sOPriceCap & " "
                                    End If
                                Case Else
                                    ' Stepping back leaves the cursor on the last consumed row, so
                                    ' the outer MoveNext lands on this non-add-on row and no
                                    ' add-on row prints twice.
                                    oRS2.MovePrevious()
                                    Exit Do
                            End Select
                        Loop

                        ' The line is printed only if at least one add-on was appended after the
                        ' starting "-".
                        If sPOItemName <> "-" Then _
                        vsp.AddTable("<200#<3450;", "", "#" & sPOItemName & ";")
                        ' Only the main row's amount is added; amounts of add-on rows consumed by
                        ' the scan are not part of the total.
                        vStdAmt = vStdAmt + ValFS(CStr(dAmt))
                        sStage = ".39"
                    End If
                End If
' S3 rows jump here, skipping printing and the add-on scan.
GetNextRecord:
                oRS2.MoveNext()
            Loop
            sStage = ".40"
            With vsp
                .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                .FontSize = 12
                .FontBold = False
                .CurrentY = .CurrentY + 50
                ' The item count printed here is vRowNo, which includes S3 rows.
                .Paragraph = _T(" <共") & CStr(vRowNo) & _T("項>")

                ' The optional total uses vStdAmt formatted with gAmtFmt.
                If msPrintKListTotal = "Y" Then
                    vTotCpy = ">1800#<1600;"
                    vRows = _T("合計") & ":" & "#" & FormatFS(vStdAmt, gAmtFmt) & _T("元") & ";"
                    .AddTable(vTotCpy, "", vRows)
                End If

                .CurrentX = mvXLT + 50
                .CurrentY = .CurrentY + 100

                ' mvKPAddTblName "Y" repeats the order ID in bold at the item font size after a
                ' blank line.
                If mvKPAddTblName = "Y" Then
                    .FontSize = miKPListFontSize
                    .FontBold = True
                    .Paragraph = ""
                    vRows = "" & pvOrderPID
                    .Paragraph = vRows
                End If
                .FontName = "Arial"
                .FontSize = 12

                .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle

                ' Open orders print the operating date gOPDate; reprints by date print
                ' psOrderDate.
                If psOrderDate = "" Then
                    .Paragraph = gOPDate & vbCrLf
                Else
                    .Paragraph = psOrderDate & vbCrLf
                End If

                If mvKListRemark <> "" Then
                    .FontName = "Arial"
                    .FontSize = 12
                    .FontBold = False
                    .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
                    .Paragraph = mvKListRemark
                End If

                .FontBold = False
                ' Unless suppressed, "C" is sent in the "control" font before EndDoc. The flag is
                ' then set True for whatever uses the form next.
                If Not mvBELL_FLAG Then
                    .FontName = "control"
                    .CtlText = "C"
                End If
                mvBELL_FLAG = True
                .EndDoc()
                ' The border is set back to a box after tbNone was used for this document.
                .TableBorder = VSPrinter8Lib.TableBorderSettings.tbBox
            End With
            rc = True
' Both a missing header and an empty item set land here without printing.
SkipPrint:
        End If
ExitProc:
        ' Errors are ignored from here, so setting the return value cannot re-enter the handler.
        On Error Resume Next
        Print_KList = rc
        Exit Function

' sStage names the stage that failed. rc keeps its value, so an error before the end returns False.
ErrorHandler:
        ' A failure while drawing a divider, for example, is reported as "Print_KList.31". Resume
        ' ExitProc clears the error before returning.
        Call ErrorProc("Print_KList" & sStage)
        Resume ExitProc
        Resume Next
    End Function 'Print_KList

End Class
