' Prints one kitchen slip for the order line at the current position of pRST, using the vsp print
' control. The function reads that record, optionally swaps the item name for its menu code, and
' prints a header with department, slip number and table. The item row is styled by the sign of
' its quantity. For an unsplit positive quantity, the following add-on rows (types A1, T1, AN, TN)
' are gathered into one extra line, and each of those rows is stamped with the slip number. Option
' Compare Text makes every string comparison here case-insensitive, so flags and item types match
' "y" as well as "Y".
Option Compare Text

Partial Public Class frmTM88
    Inherits Form

    ''' <summary>
    ''' Leaves pRST on the last record it consumed, which is the item row itself or its last add-on.
    ''' The return value starts as False and is set to True at the end; because the handler resumes
    ''' at the next statement, True means the run reached the end, not that no step failed.
    ''' </summary>
    Private Function PrintKPortTKSlip(ByRef pRST As FitsRS, _
                                      ByVal pvPrintSNo As String, _
                                      ByVal pvSplitCount As Integer, _
                                      ByVal pvCustTotal As Integer, _
                                      ByVal pvKPName As String) As Object
        On Error GoTo ErrorHandler

        PrintKPortTKSlip = False

        Dim rst As FitsRS, vLogFile As String
        Dim vPrintInfo As String, vA44Line As Object
        Dim vA1Line, vQty, vRNo As Object
        Dim vRemark, vItemName, vItemType As Object
        Dim vSnoText, vTypeNo, vPriceCap As Object
        Dim vOrderPID, vOrderTime, vTblName, vOrderUserID As Object
        Dim vListNo, vRemark1, vItemCode As Object
        Dim vItemPriceCap, vPrice, vAmt, vDelMark As Object
        Dim vA11Line, vItemType2, vQty2, vRemark2 As Object

        'M0002
        '-----------------------------------------
        vRNo = pRST("RNo")
        ' Appending "" turns a Null field into an empty string before it is compared or
        ' concatenated.
        vOrderPID = pRST("OrderPID") & ""
        vTblName = pRST("TblName") & ""
        vOrderTime = pRST("OrderTime") & ""
        vListNo = pRST("ListNo")
        vItemName = pRST("ItemName")
        vItemType = pRST("ItemType")
        vQty = ValFS(pRST("Qty") & "")
        vPriceCap = pRST("PriceCap")
        vRemark = pRST("Remark")
        vAmt = ValFS(pRST("Amt") & "")
        vTypeNo = pRST("TypeNo")
        vDelMark = pRST("DelMark") & ""
        vPrice = ValFS(pRST("Price") & "")

        ' An item name ending in ")" already carries its portion in the name, so either of the two
        ' portion captions is dropped and is not printed a second time.
        If RightFS(vItemName, 1) = ")" Then
            Select Case vPriceCap
                Case _T("例", ""), _T("小", "")
                    vPriceCap = ""
            End Select
        End If

        vOrderUserID = pRST("OrderUserID") & ""

        '二版菜品重建
        vRemark1 = ""

        ' The lookup matches TypeNo and ItemName in MENUITEM; the printed name changes only when a
        ' row exists and its ItemCode is non-empty.
        If gvKPPrintItemCode = "Y" Then
            vSQL = "Select * FROM MENUITEM"
            vSQL = vSQL & " WHERE TypeNo = " & vTypeNo
            vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName, False)
            rst = goFC.Execute(vSQL, 0)
            vItemCode = ""
            If rst.EOF = False Then
                vItemCode = rst("ItemCode") & ""
                If vItemCode <> "" Then
                    vItemName = vItemCode
                End If
            End If
            rst.Close()
        End If

        '------------------------------------------
        vsp.Preview = False

        ' This name is written to the log below and is then reset to App.EXEName after the job
        ' ends.
        vsp.DocName = _T("[出單機_", "") & vsp.Device & "]" & _T("[部門_", "") & pvKPName & "]" & _T("[桌次_", "") & vOrderPID & "]" & _T(" 菜條號: ", "") & pvPrintSNo
        vsp.StartDoc()

        vsp.SpaceBefore = 30
        vsp.LineSpacing = 110


        ' In red mode a "<RED>" paragraph is sent in the printer's red font before normal Arial
        ' text resumes; otherwise the slip starts at mvSlipTopMargin.
        If mvChkPrintKPItemRED = "Y" Then
            vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop
            vsp.FontBold = False
            vsp.FontName = "8 cpi (RED)"
            vsp.FontSize = 7
            vsp.Paragraph = "<RED>"
            vsp.FontName = "Arial"
            vsp.FontSize = 16
            vsp.CurrentX = 0
        Else
            vsp.FontName = "Arial"
            vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop
            vsp.FontBold = False
            vsp.FontSize = 16
            vsp.CurrentX = 0
            vsp.CurrentY = mvSlipTopMargin
        End If

        ' Table name is shown when time marks are hidden (Y or P) or sequence numbers are
        ' suppressed; otherwise the order PID is shown.
        Select Case gvHideTimeMark
            Case "Y", "P"
                vSnoText = vTblName
            Case Else
                If msPrintNoSeqNo = "Y" Then
                    vSnoText = vTblName
                Else
                    vSnoText = vOrderPID
                End If
        End Select

        ' Example: department "Hot", slip "12", split 2, table "T5" gives "Hot-12-2  T5"; unsplit,
        ' it gives "Hot-12 " plus the table prefix, a space and "T5".
        If pvSplitCount > 0 Then
            vPrintInfo = pvKPName & "-" & pvPrintSNo & "-" & CStr(pvSplitCount) & "  " & vSnoText
        Else
            vPrintInfo = pvKPName & "-" & pvPrintSNo & " " & mvTblPreFix & " " & vSnoText
        End If

        vsp.CtlText = vPrintInfo
        vsp.FontBold = False
        vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
        vsp.CurrentX = 0
        vsp.CurrentY = vsp.CurrentY + 420

        ' Returns (negative) and rush calls (zero) switch to the red font when red mode has not
        ' already done so, so the rest of the slip prints in it.
        If vQty <= 0 Then
            If mvChkPrintKPItemRED <> "Y" Then
                vsp.FontName = "8 cpi (RED)"
            End If
        End If

        If mvChkKPortItemTime = "Y" Then
            vsp.FontSize = 14
            ' LeftFS(...,5) keeps the first five characters of the order time, e.g. "18:42" from
            ' "18:42:07".
            vA1Line = _T("點單: ", "") & LeftFS(vOrderTime, 5)
            If ValFS(pvCustTotal) > 0 Then
                vA1Line = vA1Line & _T("           客數: ", "") & pvCustTotal
            End If
            vsp.CtlText = vA1Line & vbCrLf
        Else
            vsp.FontSize = 9
            vA1Line = FixLenLeft(_T(" 點單: ", "") & vOrderUserID, 20)
            vA1Line = vA1Line & _T("印單時間:", "") & FormatFS(Now, "HH:mm:ss")
            vsp.CtlText = vA1Line & vbCrLf
        End If
        If mvChkPrintKPremark = "Y" Then
            If mvHRemark <> "" Then
                vsp.FontSize = 10
                vsp.CurrentY = vsp.CurrentY + 30
                vA1Line = "   [" & mvHRemark & "]"
                vsp.Paragraph = vA1Line
            End If
        End If
        ' For normal items in red mode, a blank line in the plain font is printed and CurrentY is
        ' then pulled back 200, so the switch adds little height.
        If mvChkPrintKPItemRED = "Y" Then
            If vQty > 0 Then
                vsp.FontName = "8 cpi"
                vsp.FontSize = 8
                vsp.CtlText = " " & vbCrLf
                vsp.CurrentY = vsp.CurrentY - 200
                vsp.FontName = "Arial"
            End If
        End If
        vsp.CurrentY = vsp.CurrentY + 20

        If vRemark <> "" Then
            vRemark = " <" & vRemark & ">"
        End If
        vsp.FontBold = True
        vsp.FontSize = mvKPItemFontSize
        vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
        ' Table format: a left-aligned 2800-wide name column and a centred 850-wide quantity
        ' column. The tail-caption layout shifts 50 to the quantity column so the caption fits
        ' after the number.
        vA44Line = "<2800|^850;"
        vsp.TableBorder = VSPrinter8Lib.TableBorderSettings.tbTopBottom
        vsp.SpaceBefore = 30
        vsp.LineSpacing = 110

        vItemPriceCap = ""
        ' The price caption goes either after the quantity or onto the name with a dash, e.g.
        ' "Soup-Large", never both.
        If mvKPPriceCapTail = "Y" Then

            vA44Line = "<2750|^900;"

            If vPriceCap <> "" Then
                vItemPriceCap = vPriceCap
            End If
        Else
            If vPriceCap <> "" Then
                vItemName = vItemName & "-" & vPriceCap
            End If
        End If
        ' Adds the price in brackets for the market-price caption or when the global price flag is
        ' set, e.g. "Fish(350)".
        If vPriceCap = _T("時價", "") Or gvKPPrintPrice = "Y" Then
            vItemName = vItemName & "(" & vPrice & ")"
        End If

        vItemName = vItemName & vRemark1 & ""

        ' A zero amount with DelMark "F" marks the line as complimentary.
        If vAmt = 0 And UCase(vDelMark) = "F" Then
            vItemName = vItemName & _T("[招待]", "")
        End If

        ' Negative quantities print return markers and the quantity. Zero prints a rush tag and
        ' skips add-ons. A split positive slip always shows quantity 1 and also skips add-ons.
        Select Case vQty
            Case Is < 0
                vA1Line = _T("[退]", "") & vItemName & " " & vRemark & " " & CStr(vQty) & _T("|[退];", "")
                vsp.AddTable(vA44Line, "", vA1Line)

            Case Is = 0
                vA1Line = _T("[快]", "") & vItemName & vRemark & _T("|快上;", "")
                vsp.AddTable(vA44Line, "", vA1Line)
                GoTo PrintFooter

            Case Is > 0
                If pvSplitCount > 0 Then
                    vA1Line = vItemName & vRemark & "|" & "1" & vItemPriceCap & ";"
                    vsp.AddTable(vA44Line, "", vA1Line)
                    GoTo PrintFooter
                Else
                    vA1Line = vItemName & vRemark & "|" & vQty & vItemPriceCap & ";"
                    vsp.AddTable(vA44Line, "", vA1Line)
                End If
        End Select

        ' Add-on rows themselves never collect further add-ons.
        Select Case vItemType

            Case "A1", "T1", "AN", "TN"

            Case Else
                '一般品項
                vA11Line = ""

                ' Scans forward from the item. At EOF it steps back to the last record; at the
                ' first non-add-on row it steps back one, so the cursor ends on the last consumed
                ' row.
                Do While pRST.EOF = False
                    pRST.MoveNext()
                    If pRST.EOF Then
                        pRST.MoveLast()
                        Exit Do
                    End If
                    vItemType2 = pRST("ItemType") & ""
                    Select Case vItemType2

                        Case "A1", "T1", "AN", "TN"
                            '220602
                            vRNo = ValFS(pRST("RNo") & "")
                            vQty2 = ValFS(pRST("Qty") & "")
                            vRemark2 = pRST("Remark") & ""
                            If vRemark2 <> "" Then
                                vRemark2 = "-" & vRemark2
                            End If

                            ' Line mode puts each add-on on its own line with "*n" only when n >
                            ' 1, e.g. "Egg*2 -less". Slash mode joins them inline, e.g.
                            ' "/Egg*2-less".
                            If mvKPSlipA1Line = "Y" Then
                                If vQty2 > 1 Then
                                    vQty2 = "*" & vQty2
                                Else
                                    vQty2 = ""
                                End If


                                If vA11Line = "" Then
                                    vA11Line = pRST("ItemName") & vQty2 & " " & vRemark2
                                Else
                                    vA11Line = vA11Line & vbCrLf & pRST("ItemName") & vQty2 & " " & vRemark2
                                End If
                            Else
                                If vQty2 > 1 Then
                                    vA11Line = vA11Line & "/" & pRST("ItemName") & "*" & vQty2 & vRemark2
                                Else
                                    vA11Line = vA11Line & "/" & pRST("ItemName") & vRemark2
                                End If
                            End If

                            ' Unless the slip number starts with the reprint marker, each add-on
                            ' row's KSMark is set to this slip number in ORDERI.
                            If LeftFS(pvPrintSNo, 1) <> _T("補", "") Then
                                vSQL = "UPDATE ORDERI SET KSMark = " & QuotStr(pvPrintSNo, False)
                                vSQL = vSQL & " WHERE RNo = " & ValFS(vRNo)
                                goFC.Execute(vSQL, vRecAffected)
                            End If

                        Case Else
                            pRST.MovePrevious()
                            Exit Do
                    End Select
                Loop
                If vA11Line <> "" Then
                    ' The empty 150-wide first column indents the add-on text under the item.
                    vsp.AddTable("150|3500;", "", "|" & vA11Line & ";")
                End If
        End Select

PrintFooter:
        vsp.FontName = "Arial"
        vsp.FontBold = False

        '檢查最低長度
        If vsp.CurrentY <= mvKPSlipMinLen Then
            vsp.CurrentY = mvKPSlipMinLen
        End If

        ' The footer shows the operating date plus whichever of user or customer count the header
        ' did not show.
        If mvChkKPortItemTime = "Y" Then
            vsp.FontSize = 10
            vA1Line = " (" & gOPDate & _T(")  [人員: ", "") & vOrderUserID & "]"
            vsp.CtlText = vA1Line
        Else
            vsp.FontSize = 10
            vA1Line = " (" & gOPDate & _T(")  [客數: ", "") & CStr(pvCustTotal) & "]"
            vsp.CtlText = vA1Line
        End If


        vsp.FontSize = mvKPItemFontSize - 2

        vsp.Paragraph = ""
        vsp.CurrentY = vsp.CurrentY + 300
        vsp.TableBorder = VSPrinter8Lib.TableBorderSettings.tbAll
        ' Prints the slip remark twice, side by side in a fully bordered two-cell table.
        vsp.AddTable("^1900|^1900;", "", mvTKSlipRemark & "|" & mvTKSlipRemark & ";")

        ' The bell control character is sent only while mvBELL_FLAG is False; setting the flag
        ' makes later calls skip it.
        If mvBELL_FLAG = False Then
            vsp.FontName = "control"
            vsp.CtlText = "C"
            Call DoEvents()
            mvBELL_FLAG = True
        End If

        vsp.EndDoc()

        ' Logs the document name before it is reset below.
        If mvLogMode = "Y" Then
            vLogFile = vsp.DocName
            WriteLog(vLogFile, vsp.Device & ".log")
        End If

        vsp.DocName = App.EXEName

        PrintKPortTKSlip = True

        On Error Resume Next
        Exit Function

ErrorHandler:
        ' Logs the error under a fixed tag, then resumes at the statement after the failure, so
        ' printing continues.
        ErrorSave("frmTMSlip_PrintKPortTKSlip", "")
        Resume Next

    End Function

End Class
