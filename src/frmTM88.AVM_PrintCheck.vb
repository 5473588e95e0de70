' Prints a customer bill for one check number on an ESC/POS receipt printer over a serial port.
' The function opens the port, reads the check from OCHECK, its invoices from INVOICE, and its
' items from ORDERI (or only the table from ORDERH), then writes each line with PortPut. Every
' exit passes through Cleanup, so the port is closed whether printing ends normally, the check is
' missing, or an error occurs. The class fields hold print flags read here, and the server, user
' and order IDs and payment text that this function fills in. Option Compare Text makes every "Y"
' flag test case-insensitive.
Option Compare Text

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' When "Y", the four InvHead parameters are printed centred above the check details.
    ''' </summary>
    Dim msPrintCheckInvHead As String
    ''' <summary>
    ''' When "Y", the table line omits the "-seq" suffix.
    ''' </summary>
    Dim msPrintNoSeqNo As String
    ''' <summary>
    ''' When "Y", item names never get the "[ServType]" suffix.
    ''' </summary>
    Dim mvChkNoServType As Object
    ''' <summary>
    ''' When "Y", the invoice numbers are collected and an invoice line is printed.
    ''' </summary>
    Dim msPrintCheckInvNo As Object
    Dim mvOrderPID As String
    Dim mvServID As String
    Dim mvUserID As String
    ''' <summary>
    ''' Payment text in parentheses, e.g. "(desc+cash label)", built from PayType and CashAmt.
    ''' </summary>
    Dim mvPayTypeDscp As String

    ''' <summary>
    ''' Returns True only after the paper-cut command has been sent. A missing check, a port that
    ''' will not open, or any runtime error leaves it False. pvChangeMsg is printed in brackets
    ''' under the total, and psAVMErrorMsg is printed framed in asterisks.
    ''' </summary>
    Function AVM_PrintCheck(ByVal pvCheckNo As String, ByVal pvChangeMsg As String,
                            Optional ByVal psComPort As String = "COM2",
                            Optional ByVal psAVMErrorMsg As String = ""
                            ) As Object
        ' Any runtime error jumps to ErrorHandler, which logs it and resumes at Cleanup, so the
        ' port still gets closed.
        On Error GoTo ErrorHandler

        AVM_PrintCheck = False

        Dim rs As FitsRS
        Dim rs1 As FitsRS
        Dim rs2 As FitsRS
        Dim lvAmt As Integer
        Dim lvItemType, lvPrice, lvItemKind As String
        Dim lvOrderID, lvServType, lvPriceCap, lvRemark, lvTypeNo As String
        Dim lvQty As Integer
        Dim lvTmp1, lvTmp2 As String
        Dim lvPapaEscP As String = ""
        Dim ldRemarkDisc As Decimal
        Dim liRowNo, RowCheckAmt, RowOrderAmt, liAmt1, RowDeductAmt, RowQty As Integer
        Dim RowBillTime, RowService, RowTax, RowCheckDate As String
        Dim RowPayType, RowInvNo As String
        Dim RowRemark, RowCustTotal, RowCustNo, RowVIPNo As String
        Dim RowCashAmt, RowPayAmt1, RowPayAmt2, RowPayAmt3, RowPayAmt4, RowCardArea As Integer
        Dim RowChkCardType As String
        Dim lvCardTypeDscp As String
        Dim lvChkNo, lvChkCardType, lvTableName, lvTableSeq, lvVch, lvTmp As String
        Dim lvPortStr As String
        Dim lhPrint As IntPtr
        Dim lvComPort As String

        lvTmp = ""
        lvPortStr = ""

        lhPrint = IntPtr.Zero

        ' '
        ' Try to open the serial/COM port at 9600 baud
        ' '

        lvComPort = psComPort
        ' On failure the user sees the port name in a message and nothing is printed.
        If Not PortOpen(lvComPort, lhPrint, 9600, 0, 1000, 8) Then

            lvTmp = _T("無法開啟出單機連接埠", "") & ":" & lvComPort
            frmMsg.ShowMsg(lvTmp, "", False)
            GoTo Cleanup

        End If

        ' ESC @ resets the printer to its default modes before any layout command. It is sent
        ' twice, with DoEvents pumping messages in between.
        lvPortStr = ESC & "@" 'Esc & "@"
        PortPut(lhPrint, lvPortStr)
        Dim lvLPMode As String = ""

        DoEvents()

        lvPortStr = ESC & "@"
        PortPut(lhPrint, lvPortStr)
        DoEvents()

        ' ESC a 0 sets left justification.
        lvPortStr = ESC & "a" & Chr(0)
        PortPut(lhPrint, lvPortStr)

        vSQL = "SELECT *"
        vSQL += " From OCHECK"
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " ORDER BY CheckNo"
        rs = goFC.Execute(vSQL, 0)

        ' When no OCHECK row matches, only the reset commands have been sent, and the function
        ' returns False.
        If Not rs.EOF Then
            ' Appending "" forces a string, so Val turns empty fields into 0.
            RowCheckDate = rs("CheckDate") & ""
            RowCheckAmt = Val(rs("CheckAmt") & "")
            RowBillTime = rs("BillTime") & ""
            RowService = Val(rs("Service") & "")
            RowOrderAmt = Val(rs("OrderAmt") & "")
            RowTax = Val(rs("Tax") & "")
            ldRemarkDisc = Val(rs("Discount") & "")
            RowDeductAmt = Val(rs("DeductAmt") & "")
            mvServID = rs("ServID") & ""
            mvUserID = rs("UserID") & ""
            RowRemark = rs("Remark") & ""
            RowCustTotal = rs("CustTotal") & ""
            RowCustNo = rs("CustNO") & ""
            RowCashAmt = Val(rs("CashAmt") & "")
            RowPayAmt1 = Val(rs("PayAmt1") & "")
            RowPayAmt2 = Val(rs("PayAmt2") & "")
            RowPayAmt3 = Val(rs("PayAmt3") & "")
            RowPayAmt4 = Val(rs("PayAmt4") & "")
            RowVIPNo = rs("VIPNo") & ""
            RowCardArea = 0

            RowPayType = rs("PayType") & ""
            lvCardTypeDscp = ""
            ' With no PayType, the label depends on the amount: CheckAmt 120 gives "(現收)" and
            ' CheckAmt 0 gives "(結帳)". If a PayType has no code description, it becomes "(複式)".
            If RowPayType = "" Then
                lvCardTypeDscp = _T("現收", "")
                If RowCheckAmt > 0 Then
                    mvPayTypeDscp = "(" & _T("現收", "") & ")"
                Else
                    mvPayTypeDscp = "(" & _T("結帳", "") & ")"
                End If
            Else
                If Not GetCodeDscp("PayType", RowPayType, lvCardTypeDscp, "", Nothing) Then
                    mvPayTypeDscp = "(" & _T("複式", "") & ")"
                Else
                    If RowCashAmt > 0 Then
                        mvPayTypeDscp = "(" & lvCardTypeDscp & "+" & _T("現金", "") & ")"
                    Else
                        mvPayTypeDscp = "(" & lvCardTypeDscp & ")"
                    End If
                End If
            End If

            RowInvNo = "" : RowChkCardType = ""
            ' Invoices are read only when the check has a BillTime. For example, invoices A1 and
            ' A2 with card types C1 and C2 become "A1/A2" and "C1/C2".
            If (RowBillTime <> "") And (msPrintCheckInvNo = "Y") Then
                vSQL = "Select * From INVOICE "
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
                vSQL = vSQL & "   AND DelMark = '' "
                vSQL = vSQL & " ORDER BY InvNo"
                rs1 = goFC.Execute(vSQL, 0)
                Do Until rs1.EOF

                    If RowInvNo = "" Then
                        RowInvNo = rs1("InvNo") & ""
                        RowChkCardType = rs1("CardType") & ""
                    Else
                        RowInvNo = RowInvNo & "/" & rs1("InvNo") & ""
                        RowChkCardType = RowChkCardType & "/" & rs1("CardType") & ""
                    End If

                    rs1.MoveNext()
                Loop

            End If
            ' For credit-card payments with gvInputCardType "Y", the joined invoice card types are
            ' appended directly after the closing parenthesis.
            If lvCardTypeDscp = _T("信用卡", "") Then
                If gvInputCardType = "Y" Then
                    mvPayTypeDscp = mvPayTypeDscp & "" & RowChkCardType
                End If
            End If

            lvTableName = "" : lvVch = "" : lvTableSeq = ""
            vSQL = "SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL + " order by OrderPID, OrderTime, ListNo"
            rs1 = goFC.Execute(vSQL, 0)
            ' The first ORDERI row supplies the table name and sequence. rs1 is left on that row,
            ' so the item loop below still prints it. mvOrderPID is set only on this path.
            If Not rs1.EOF Then
                lvOrderID = rs1("OrderPID") & ""
                lvTableName = rs1("TblName") & ""
                lvTableSeq = rs1("TblSeq") & ""
                mvOrderPID = lvOrderID
            Else
                ' ORDERH is used only for the table name and sequence when the check has no ORDERI
                ' rows.
                vSQL = "SELECT *"
                vSQL = vSQL & " FROM ORDERH h "
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
                vSQL = vSQL + " order by OrderPID "
                rs2 = goFC.Execute(vSQL, 0)
                If Not rs2.EOF Then
                    lvOrderID = rs2("OrderPID") & ""
                    lvTableName = rs2("TblName") & ""
                    lvTableSeq = rs2("TblSeq") & ""
                End If

            End If
            lvChkNo = pvCheckNo

            'Print header
            lvPortStr = ESC & "!0"
            PortPut(lhPrint, lvPortStr)
            ' ESC ! "0" and FS ! 12 turn on double width and height for both character sets, so
            ' the table header prints large.
            lvPortStr = FS & "!" & Chr(12)
            PortPut(lhPrint, lvPortStr)

            lvPortStr = ESC & "a" & Chr(0)
            PortPut(lhPrint, lvPortStr)
            If msPrintNoSeqNo = "Y" Then
                lvPortStr = "[" & _T("帳單", "") & "]" & lvTableName & vbCrLf
            Else
                ' For example, table "A3" with sequence "2" prints "[帳單]A3-2".
                lvPortStr = "[" & _T("帳單", "") & "]" & lvTableName & "-" & lvTableSeq & vbCrLf
            End If

            PortPut(lhPrint, lvPortStr)

            ' ESC d 1 feeds one line after the header.
            lvPortStr = ESC & "d" & Chr(1)
            PortPut(lhPrint, lvPortStr)

            ' Back to normal-size characters for the body.
            lvPortStr = ESC & "!" & Chr(0)
            PortPut(lhPrint, lvPortStr)
            lvPortStr = FS & "!" & Chr(0)
            PortPut(lhPrint, lvPortStr)

            lvPortStr = ESC & "a" & Chr(0)
            PortPut(lhPrint, lvPortStr)
            ' ESC 3 sets line spacing, FS S sets Kanji spacing to 0 left and 2 right, and ESC SP 1
            ' adds one unit to the right of each character.
            lvPortStr = ESC & "3" & "F"
            PortPut(lhPrint, lvPortStr)
            lvPortStr = FS & "S" & Chr(0) & Chr(2)
            PortPut(lhPrint, lvPortStr)

            lvPortStr = ESC & " " & Chr(1)
            PortPut(lhPrint, lvPortStr)


            'print InvoiceHead
            Dim lvHead0 As String = "", lvHead1 As String = ""
            Dim lvHead2 As String = "", lvHead3 As String = ""

            If msPrintCheckInvHead = "Y" Then
                ' Each heading is upper-cased only when GetParamValue reports success. Otherwise
                ' it keeps whatever that call left in the variable.
                If goFC.GetParamValue("InvHead0", lvHead0) Then
                    lvHead0 = UCase(lvHead0)
                End If
                If goFC.GetParamValue("InvHead1", lvHead1) Then
                    lvHead1 = UCase(lvHead1)
                End If
                If goFC.GetParamValue("InvHead2", lvHead2) Then
                    lvHead2 = UCase(lvHead2)
                End If
                If goFC.GetParamValue("InvHead3", lvHead3) Then
                    lvHead3 = UCase(lvHead3)
                End If


                lvPortStr = ESC & "a" & Chr(1)
                PortPut(lhPrint, lvPortStr)

                lvPortStr = "" & lvHead0 & vbCrLf
                PortPut(lhPrint, lvPortStr)

                If lvHead1 <> "" Then
                    lvPortStr = lvHead1 & vbCrLf
                    PortPut(lhPrint, lvPortStr)
                End If

                If lvHead2 <> "" Then
                    lvPortStr = lvHead2 & vbCrLf
                    PortPut(lhPrint, lvPortStr)
                End If
                ' The third heading prints only if at least one of the second or third is
                ' non-empty.
                If (lvHead1 & lvHead2) = "" Then
                    lvHead3 = ""
                End If
                If lvHead3 <> "" Then
                    lvPortStr = lvHead3 & vbCrLf
                    PortPut(lhPrint, lvPortStr)
                End If

                lvPortStr = ESC & "a" & Chr(0)
                PortPut(lhPrint, lvPortStr)

            End If

            lvPortStr = _T("單號", "") & ": " & lvChkNo & " "
            PortPut(lhPrint, lvPortStr & vbCrLf)

            lvPortStr = _T("機台", "") & ": " & gPOSID & vbCrLf
            PortPut(lhPrint, lvPortStr)
            ' The time printed is the current clock, not the check's BillTime, next to the
            ' operating date gOPDate.
            lvPortStr = _T("時間", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
            lvPortStr &= vbCrLf

            PortPut(lhPrint, lvPortStr)
            If msPrintCheckInvNo = "Y" Then
                ' RowInvNo is empty when BillTime is empty, so the label then prints with no
                ' number.
                lvPortStr = _T("發票號碼", "") & ": " & RowInvNo
                PortPut(lhPrint, lvPortStr & vbCrLf)
            End If

            lvPortStr = ESC & "3" & "F"
            PortPut(lhPrint, lvPortStr)
            lvPortStr = FS & "S" & Chr(0) & Chr(2)
            PortPut(lhPrint, lvPortStr)

            lvPortStr = ESC & " " & Chr(1)
            PortPut(lhPrint, lvPortStr)
            ' The 28 dashes match the item-line width of 22 + 1 + 5 columns.
            lvPortStr = "----------------------------"
            PortPut(lhPrint, lvPortStr & vbCrLf)
            lvPortStr = " " & _T("品名", "") & " x " & _T("數量", "") & "          " & _T("金額", "")
            PortPut(lhPrint, lvPortStr & vbCrLf)
            lvPortStr = "----------------------------"
            PortPut(lhPrint, lvPortStr & vbCrLf)

            lvPapaEscP = GetSetting("AP7", "KP", "EscP_DH", "")
            If lvPapaEscP = "Y" Then
                lvPortStr = ESC & "!" & Chr(16)
                PortPut(lhPrint, lvPortStr)
                lvPortStr = FS & "!" & Chr(8)
                PortPut(lhPrint, lvPortStr)
            End If

            liRowNo = 0
            RowQty = 0 : liAmt1 = 0
            Do Until rs1.EOF
                lvItemType = rs1("ItemName") & ""
                lvItemKind = rs1("ItemType") & ""
                lvPriceCap = rs1("PriceCap") & ""
                lvPrice = Val(rs1("Price") & "")
                lvTypeNo = Val(rs1("TypeNo") & "")
                lvQty = Val(rs1("Qty") & "")
                lvAmt = Val(rs1("Amt") & "")
                lvOrderID = rs1("OrderPID") & ""
                lvChkCardType = rs1("RefKPType") & ""
                lvServType = rs1("ServType") & ""
                lvRemark = rs1("Remark") & ""

                ' Rows whose name ends in ".." with a zero price are skipped entirely: not printed
                ' and not counted.
                If RightFS(lvItemType, 2) = ".." And lvPrice = 0 Then
                Else
                    lvTmp1 = lvItemType
                    If lvServType <> "" Then

                        ' The service-type suffix is not added when LeftFS(lvTableName, 2) matches
                        ' one of the three listed labels.
                        If mvChkNoServType <> "Y" Then
                            Select Case LeftFS(lvTableName, 2)
                                Case _T("外賣", ""), _T("外帶", "")
                                Case _T("外送", "")

                                Case Else
                                    lvTmp1 = lvTmp1 & "[" & lvServType & "]"
                            End Select

                        End If
                    End If

                    ' liRowNo adds Qty for every kind except A1/T1/AN/TN, which print indented in
                    ' parentheses and are not counted. S2/S3/SX print with a leading " -".
                    Select Case lvItemKind
                        Case "S1", "SN"
                            liRowNo = liRowNo + lvQty
                        Case "S2", "S3", "SX"
                            lvTmp1 = " -" & lvTmp1
                            liRowNo = liRowNo + lvQty
                        Case "A1", "T1", "AN", "TN"
                            lvTmp1 = " (" & lvTmp1 & ")"
                        Case "NT"
                            liAmt1 = liAmt1 + lvAmt
                            liRowNo = liRowNo + lvQty
                        Case Else
                            liRowNo = liRowNo + lvQty
                    End Select
                    lvTmp2 = ""
                    If lvPriceCap = "" Then
                        lvTmp2 = lvTmp2 & lvTmp1
                    Else
                        lvTmp2 = lvTmp2 & lvTmp1 & "-" & lvPriceCap
                    End If
                    lvTmp2 = lvTmp2 & " x" & CStr(lvQty)
                    ' Width is measured with LenB. For example, "Tea-L x2" fits within 22 and is
                    ' padded to 22, followed by a space and the amount right-aligned in 5. A
                    ' longer name gets its own line, and the amount goes on the next line under
                    ' the amount column.
                    If LenB(lvTmp2) <= 22 Then
                        lvPortStr = FixLenLeft(lvTmp2, 22)
                        lvPortStr = lvPortStr & " " & FixLenRight(lvAmt, 5)
                        PortPut(lhPrint, lvPortStr & vbCrLf)
                    Else
                        lvPortStr = lvTmp2
                        PortPut(lhPrint, lvPortStr & vbCrLf)
                        lvPortStr = Space(22) & " " & FixLenRight(lvAmt, 5)
                        PortPut(lhPrint, lvPortStr & vbCrLf)
                    End If

                    ' An item remark prints on its own line, prefixed "  **".
                    If lvRemark <> "" Then
                        lvTmp2 = "  **" & lvRemark
                        lvPortStr = lvTmp2
                        PortPut(lhPrint, lvPortStr & vbCrLf)
                    End If
                End If

                rs1.MoveNext()
            Loop

            lvPortStr = ESC & "!" & Chr(0)
            PortPut(lhPrint, lvPortStr)
            lvPortStr = FS & "!" & Chr(0)
            PortPut(lhPrint, lvPortStr)
            lvPortStr = "----------------------------"
            PortPut(lhPrint, lvPortStr & vbCrLf)

            ' Shows the total counted quantity, e.g. three items of Qty 2, 1 and 1 give 4.
            lvPortStr = "          <" & _T("計", "") & ": " & liRowNo & _T("份", "") & ">"
            PortPut(lhPrint, lvPortStr & vbCrLf)


            '   折扣---------------
            If ldRemarkDisc <> 0 Then
                ' A Discount of 30 prints "-" plus Format(30, gAmtFmt), right-aligned in 8
                ' columns. If the check has a Remark, it follows in angle brackets.
                If RowRemark = "" Then
                    lvPortStr = FixLenRight("-" & Format(ldRemarkDisc, gAmtFmt), 8) & _T("元", "") & " "
                Else
                    lvPortStr = FixLenRight("-" & Format(ldRemarkDisc, gAmtFmt), 8) & _T("元", "") & "  <" & RowRemark & ">"
                End If

                lvPortStr = "折扣額: " & lvPortStr
                PortPut(lhPrint, lvPortStr & vbCrLf)
            End If

            lvPortStr = ""
            PortPut(lhPrint, lvPortStr & vbCrLf)

            lvPortStr = ESC & "!0"
            PortPut(lhPrint, lvPortStr)
            ' The grand total prints double size, using CheckAmt from OCHECK, not a sum of the
            ' printed lines.
            lvPortStr = FS & "!" & Chr(12)
            PortPut(lhPrint, lvPortStr)
            lvPortStr = _T("總計", "") & ":" & FormatFS(RowCheckAmt, gAmtFmt) & _T("元", "")
            PortPut(lhPrint, lvPortStr & vbCrLf)

            lvPortStr = ESC & "!" & Chr(0)
            PortPut(lhPrint, lvPortStr)
            lvPortStr = FS & "!" & Chr(0)
            PortPut(lhPrint, lvPortStr)

            If pvChangeMsg <> "" Then
                ' No line break is sent here; the empty line sent next ends this line.
                lvPortStr = "  [" & pvChangeMsg & "]"
                PortPut(lhPrint, lvPortStr)
            End If

            lvPortStr = ""
            PortPut(lhPrint, lvPortStr & vbCrLf)

            ' The AVM message is framed by blank lines and asterisk rules so it stands out on the
            ' slip.
            If psAVMErrorMsg <> "" Then
                lvPortStr = ""
                PortPut(lhPrint, lvPortStr & vbCrLf)

                lvPortStr = "****************************"
                PortPut(lhPrint, lvPortStr & vbCrLf)
                lvPortStr = psAVMErrorMsg
                PortPut(lhPrint, lvPortStr & vbCrLf)
                lvPortStr = "****************************"
                PortPut(lhPrint, lvPortStr & vbCrLf)

                lvPortStr = ""
                PortPut(lhPrint, lvPortStr & vbCrLf)
            End If

            lvPortStr = ""
            PortPut(lhPrint, lvPortStr & vbCrLf)

            ' ESC d 6 feeds six lines, so the last text clears the cutter before GS V 0 makes a
            ' full cut.
            lvPortStr = ESC & "d" & Chr(6)
            PortPut(lhPrint, lvPortStr)

            lvPortStr = GS & "V" & Chr(0)
            PortPut(lhPrint, lvPortStr)
            AVM_PrintCheck = True
        End If


Cleanup:

        ' Errors during closing are ignored, so Cleanup cannot loop back into ErrorHandler.
        On Error Resume Next

        ' '
        ' Close serial port
        ' '
        PortClose(lhPrint)

        Exit Function

ErrorHandler:

        ' ErrorProc receives the function name. Execution then resumes at Cleanup, with the return
        ' value still False unless the cut was already sent.
        ErrorProc("AVM_PrintCheck")
        Resume Cleanup
        Resume Next

    End Function

End Class
