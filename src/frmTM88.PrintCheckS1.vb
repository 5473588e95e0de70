' Prints a restaurant check (bill) for one check number, either by handing off to an ESC or 58mm
' printer routine chosen from registry settings, or by laying the receipt out on the vsp print
' control. The layout path reads the OCHECK header row, then optionally INVOICE, ORDERI, ORDERH
' and Cust rows. It fills the page in a fixed order: header, item table, free items, totals,
' payment breakdown, remarks, member card data, EndDoc. Many class-level flags (ms*, mv*, gv*
' settings) choose which sections appear. The layout path also keeps running totals of deductions,
' deposits, tax-free and pre-collected amounts for the totals block.
Option Compare Text
Option Strict Off
Option Explicit On

Imports VSPrinter8Lib

Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when a delegated printer routine returns True, or when the vsp layout
    ''' reaches its end. The early Exit Function paths (printer missing, check not found, ESC
    ''' connection failure) leave the Boolean at its default False. pvRePrintFlag is appended after
    ''' the pay type description on a settled check's number line. pvChangeMsg is printed only when
    ''' change printing is enabled.
    ''' </summary>
    Function PrintCheckS1(ByVal pvCPrinter As String, ByVal pvCheckNo As String, ByVal pvPreview As Boolean, Optional ByVal pvChangeMsg As String = "", Optional pvRePrintFlag As String = "") As Boolean
        On Error GoTo ErrH
        Dim mvDeductAmt As Decimal
        Dim mvPrice As Decimal
        Dim mvOrderQty As Integer
        Dim mvPr58MM As String
        Dim mvEscP As String
        ' mvItemRow totals the quantities printed for the item count line. mvNSChkItemAmt sums
        ' rows whose RefKPType is "NI" (pre-collected amounts), and mvNSTotAmt sums "NT" unit
        ' rows, used for the tax-free split.
        Dim mvItemRow As Integer = 0
        Dim mvNSChkItemAmt As Decimal = 0
        Dim mvNSTotAmt As Decimal = 0
        Dim MyTxnNo As String
        Dim xUnit As String = "", xPrice As String = ""
        Dim xPayAmt1 As Decimal, xPayAmt2 As Decimal, xPayAmt3 As Decimal, xPayAmt4 As Decimal
        Dim xiEnd As Integer
        Dim mvVcardBatchKey As Integer

        Dim pvRePrint As String

        If pvRePrintFlag = "" Then
            pvRePrint = ""
        Else
            pvRePrint = pvRePrintFlag
        End If


        ' Routing by two registry flags: 58mm with ESC goes to PrintCheck58mm, and 58mm without
        ' ESC goes to PrintCheck58S1, the only delegate that receives pvPreview. Full width with
        ' ESC goes to a per-customer ESC routine. Only full width without ESC uses the vsp layout
        ' below.
        mvPr58MM = GetSetting("AP7", "KP", "PrintCheck58mm", "")
        mvEscP = GetSetting("AP7", "KP", "PrintCheckESC", "")
        If mvPr58MM = "Y" Then
            If mvEscP = "Y" Then
                PrintCheckS1 = PrintCheck58mm(pvCPrinter, pvCheckNo, pvChangeMsg, pvRePrint)
            Else
                PrintCheckS1 = PrintCheck58S1(pvCPrinter, pvCheckNo, pvPreview, pvChangeMsg, pvRePrint)
            End If
        Else
            If mvEscP = "Y" Then

                '2020-08-05 調整為依店舖 2019-04-22 china spec
                Select Case gvCustApp
                    Case "RPSC"
                        PrintCheckS1 = PrintCheck_RPSC(pvCPrinter, pvCheckNo, pvChangeMsg, pvRePrint)
                    Case Else
                        PrintCheckS1 = PrintCheckESC(pvCPrinter, pvCheckNo, pvChangeMsg, pvRePrint)
                End Select
            Else

                Dim mvPrinterName As String
                Dim xMsg As String = ""
                Dim mvTblFmt As String = ""
                mvPrinterName = vsp.Device
                ' Checked before vsp.Device is changed, so a missing printer leaves the control's
                ' device as it was and returns False after showing the message.
                If IsPrinterInstalled(pvCPrinter) = False Then
                    vMsg = _T("沒有安裝印表機", "") & ":" & pvCPrinter
                    frmMsg.ShowMsg(vMsg, "", False)
                    Exit Function
                End If
                vsp.Device = pvCPrinter
                ' When Preview is True, EndDoc does not send straight to the printer; the form is
                ' shown as a dialog at the end so the user can see the rendered page.
                If pvPreview = True Then
                    vsp.Preview = True
                Else
                    vsp.Preview = False
                End If
                ' The header row supplies amounts, bill time, customer, user and VIP fields for
                ' the whole receipt; if the check number has no OCHECK row, the function returns
                ' False before any document is started.
                vSQL = "SELECT *"
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
                vSQL = vSQL & " ORDER BY CheckNo"
                Dim xRs As FitsRS = goFC.Execute(vSQL, 0)
                If xRs.EOF = True Then Exit Function

                Dim mvCheckDate As String
                Dim mvCheckAmt As Decimal
                Dim mvPayType As String
                Dim mvBillTime As String
                Dim mvCustNo As String
                Dim mvService As Integer
                Dim mvOrderAmt As Decimal
                Dim mvTax As Integer
                Dim mvDiscount As Integer
                Dim mvCheckDeductAmt As Object
                Dim mvTmpRemark As String

                mvCheckDate = xRs("CheckDate") & ""
                mvCheckNo = xRs("CheckNo") & ""
                ' Numeric columns pass through & "" and Val, so a NULL or non-numeric value
                ' becomes 0 instead of raising an error.
                mvCheckAmt = Val(xRs("CheckAmt") & "")
                mvBillTime = xRs("BillTime") & ""
                mvCustNo = xRs("CustNo") & ""
                mvService = Val(xRs("Service") & "")
                mvOrderAmt = Val(xRs("OrderAmt") & "")
                mvTax = Val(xRs("Tax") & "")
                mvDiscount = Val(xRs("Discount") & "")
                mvCheckDeductAmt = Val(xRs("DeductAmt") & "")
                mvCustTotal = Val(xRs("CustTotal") & "")
                mvServID = xRs("ServID") & ""
                mvUserID = xRs("UserID") & ""
                mvTmpRemark = xRs("Remark") & ""

                mvVIPNo = xRs("VIPNo") & ""
                ' mvPrintCheckBarCode is split as: first three characters for the tax ID, and from
                ' the fifth character on for the barcode body, so the fourth character is skipped.
                ' The barcode goes through a separate ESC handle that is opened and closed here,
                ' before the vsp document starts.
                If mvPrintCheckBarCode <> "" Then
                    Dim xCTaxID As String
                    Dim xCBarCode As String
                    Dim xEscPHandle As IntPtr

                    xCTaxID = LeftFS(mvPrintCheckBarCode, 3)
                    xCBarCode = Mid(mvPrintCheckBarCode, 5)
                    If EscP_Open(pvCPrinter, xEscPHandle) = False Then
                        xMsg = _T("出單機連線錯誤", "") & ":" & pvCPrinter
                        frmMsg.ShowMsg(xMsg, "", False)
                        Exit Function
                    End If
                    EscBarCode(xEscPHandle, xCTaxID, xCBarCode, mvCheckAmt, pvCheckNo)
                    EscP_Close(xEscPHandle)
                End If

                Dim mvCashAmt As Decimal

                mvCashAmt = Val(xRs("CashAmt") & "")

                xPayAmt1 = Val(xRs("PayAmt1") & "")
                xPayAmt2 = Val(xRs("PayAmt2") & "")
                xPayAmt3 = Val(xRs("PayAmt3") & "")
                xPayAmt4 = Val(xRs("PayAmt4") & "")

                Dim mvPayTypeCName As String = ""
                Dim mvInvCardType As String = "", mvInvRemark As String = "", mvInvTmpRemark As String = ""
                mvPayType = xRs("PayType") & ""

                mvPayTypeCName = ""
                ' Builds the pay type note shown beside the check number. With no pay type, the
                ' cash label is used, and the note depends on whether CheckAmt is positive. When
                ' the code lookup fails, the note is the mixed label. When it succeeds, "+cash" is
                ' added if CashAmt is positive, so card 800 with cash 200 reads "(card+cash)".
                If mvPayType = "" Then
                    mvPayTypeCName = _T("現收", "")
                    If mvCheckAmt > 0 Then
                        mvPayTypeDscp = "(" & _T("現收", "") & ")"
                    Else
                        mvPayTypeDscp = "(" & _T("結帳", "") & ")"
                    End If
                Else
                    If GetCodeDscp("PayType", mvPayType, mvPayTypeCName, "", Nothing) = False Then
                        mvPayTypeDscp = "(" & _T("複式", "") & ")"
                    Else
                        If mvCashAmt > 0 Then
                            mvPayTypeDscp = "(" & mvPayTypeCName & "+" & _T("現金", "") & ")"
                        Else
                            mvPayTypeDscp = "(" & mvPayTypeCName & ")"
                        End If
                    End If
                End If


                mvInvRemark = ""
                mvInvCardType = ""
                mvInvTmpRemark = ""
                Dim mvCardUseInv As String = ""
                ' Invoices are read only for settled checks (BillTime set) and when invoice
                ' printing is on. Deleted invoices are excluded by DelMark = ''.
                If mvBillTime <> "" And msPrintCheckInvNo = "Y" Then
                    vSQL = "Select * From INVOICE "
                    vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
                    vSQL = vSQL & "   AND DelMark = '' "
                    vSQL = vSQL & " ORDER BY InvNo"
                    Dim xRs1 As FitsRS = goFC.Execute(vSQL, 0)
                    Dim xInvRemark As String
                    Do Until xRs1.EOF
                        xInvRemark = xRs1("Remark") & ""
                        ' When several invoices carry a BNo, the last one read in InvNo order
                        ' wins.
                        If xRs1("BNo") & "" <> "" Then
                            mvCardUseInv = xRs1("BNo") & ""
                        End If

                        ' Only remarks beginning "C/N:" are kept, and only their last four
                        ' characters: "C/N:12345678" has length 12, so Mid(…, 9, 4) gives "5678".
                        ' Other remarks become empty but still take a slot.
                        If Mid(xInvRemark, 1, 4) = "C/N:" Then
                            xInvRemark = Mid(xInvRemark, Len(xInvRemark) - 3, 4)
                        Else
                            xInvRemark = ""
                        End If

                        ' The invoice numbers, card types and C/N tails are joined with "/" in
                        ' step, so the n-th part of each string belongs to the same invoice, e.g.
                        ' "AB001/AB002".
                        If mvInvRemark = "" Then
                            mvInvRemark = xRs1("InvNo") & ""
                            mvInvCardType = xRs1("CardType") & ""
                            mvInvTmpRemark = xInvRemark
                        Else
                            mvInvRemark = mvInvRemark & "/" & xRs1("InvNo") & ""
                            mvInvCardType = mvInvCardType & "/" & xRs1("CardType") & ""
                            mvInvTmpRemark = mvInvTmpRemark & "/" & xInvRemark
                        End If
                        xRs1.MoveNext()
                    Loop
                End If

                ' The card type from the invoices is added to the pay type note only when the pay
                ' type name equals the credit card label and card type entry is enabled.
                If mvPayTypeCName = _T("信用卡", "") Then
                    If gvInputCardType = "Y" Then
                        mvPayTypeDscp = mvPayTypeDscp & "" & mvInvCardType
                    End If
                End If


                '*** 列出點餐內容
                If msPrintCheckSort = "Y" Then
                    vSQL = "SELECT i.OrderPID "
                    vSQL = vSQL & "   , i.TypeNo, i.ItemName, i.ItemType "
                    vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.RefKPType "
                    vSQL = vSQL & "   , i.Price , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
                    vSQL = vSQL & " FROM ORDERI i "
                    vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
                    vSQL = vSQL & "   AND Not (i.Price <> 0 AND i.Amt = 0 ) "
                    vSQL = vSQL & " GROUP BY i.OrderPID "
                    vSQL = vSQL & "   , i.TypeNo, i.ItemName"
                    vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
                    vSQL = vSQL & " ORDER BY i.OrderPID, i.TypeNo, i.ItemName "
                ElseIf msPrintCheckSort = "NR" Then
                    vSQL = "SELECT * "
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                    vSQL = vSQL & "   AND Qty > 0 "
                    vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
                Else
                    vSQL = "SELECT * "
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                    vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
                End If
                Dim xRs2 As FitsRS = goFC.Execute(vSQL, 0)
                ' mvOrderPID is taken from the first item row. If the check has no items, it comes
                ' from the first ORDERH row. If neither exists, it keeps whatever value it already
                ' held.
                If xRs2.EOF = False Then
                    mvOrderPID = xRs2("OrderPID") & ""
                Else
                    vSQL = "SELECT *"
                    vSQL = vSQL & " FROM ORDERH h "
                    vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
                    vSQL = vSQL & " order by OrderPID"
                    Dim xRs3 As FitsRS = goFC.Execute(vSQL, 0)
                    If Not xRs3.EOF Then
                        mvOrderPID = xRs3("OrderPID") & ""
                    End If
                End If

                vsp.StartDoc()

                ' Finds the table part of the order ID before the first "-". For "A12-1030", InStr
                ' returns 4, so the prefix length is 3 and mvOrderPIDp is "A12". With no "-",
                ' InStr gives 0, the text "-1" is below 1, and the full length is used.
                Dim mvTmpStr As String = CStr(InStr(1, mvOrderPID, "-", CompareMethod.Text) - 1)
                If mvTmpStr < 1 Then mvTmpStr = Len(mvOrderPID)
                '----進行列印(以下為VSPrinter列印的語法,其他請參照VSPrinter OCX使用說明)----
                Dim mvOrderPIDp As String
                Dim mvLogoTXT As String
                Dim mvLogoTXTOff As String
                mvOrderPIDp = Mid(mvOrderPID, 1, CInt(mvTmpStr))
                ' With TableSep "#;", "#" separates cells and ";" ends a row in every AddTable
                ' string below.
                vsp.TableSep = "#;"
                mvLogoTXT = ""
                mvLogoTXTOff = 0

                ' Logo mode "Y" draws a 950 by 950 square logo at the top left and indents the
                ' title with spaces so text clears it. Mode "L" draws a wide 3500 by 850 banner
                ' and instead pushes the first text line down by 850.
                If mvPrintCheckLogo = "Y" Then
                    vsp.X1 = 100
                    vsp.Y1 = 100
                    vsp.X2 = vsp.X1 + 950
                    vsp.Y2 = vsp.Y1 + 950
                    vsp.Picture = picLogo.Image

                    mvLogoTXT = "     "
                ElseIf mvPrintCheckLogo = "L" Then
                    vsp.X1 = 100
                    vsp.Y1 = 100
                    vsp.X2 = vsp.X1 + 3500
                    vsp.Y2 = vsp.Y1 + 850
                    vsp.Picture = picLogo.Image
                    mvLogoTXT = ""
                    mvLogoTXTOff = 850
                End If
                vsp.FontName = "Tahoma"
                vsp.LineSpacing = 110
                vsp.SpaceBefore = 50
                vsp.TextAlign = 6

                ' mvXLT and mvYLT are the page origin offsets used for every position and rule
                ' line on the receipt.
                vsp.CurrentY = mvYLT + 100 + mvLogoTXTOff
                vsp.CurrentX = mvXLT + 200

                ' When table names are hidden, the title is the store name alone, and only if that
                ' is enabled. Otherwise the table or order ID follows the store name, or the table
                ' label when the store name is off.
                If mvPrintCheckNoTblName = "Y" Then
                    If mvPrintCheckCustName = "Y" Then
                        vsp.FontSize = 17
                        vsp.FontBold = True
                        vsp.CtlText = mvLogoTXT & gCustName & vbCrLf
                    End If
                Else
                    If mvPrintCheckCustName = "Y" Then
                        vsp.FontSize = 17
                        vsp.FontBold = True
                        If msPrintNoSeqNo = "Y" Then
                            vsp.CtlText = mvLogoTXT & gCustName & ":" & mvOrderPIDp & vbCrLf
                        Else
                            If gvHideTimeMark = "Y" Then '2017-04-10
                                ' With gvHideTimeMark "Y", the full order ID is replaced by its
                                ' prefix plus "-C" and its last two characters, so "A12-103045"
                                ' prints as "A12-C45".
                                vsp.CtlText = mvLogoTXT & gCustName & ":" & mvOrderPIDp & "-C" & Mid(mvOrderPID, Len(mvOrderPID) - 1, 2) & vbCrLf
                            Else
                                vsp.CtlText = mvLogoTXT & gCustName & ":" & mvOrderPID & vbCrLf
                            End If
                        End If
                    Else
                        vsp.FontSize = 17
                        vsp.FontBold = True
                        If msPrintNoSeqNo = "Y" Then
                            vsp.CtlText = mvLogoTXT & _T("桌名", "") & ":" & mvOrderPIDp & vbCrLf
                        Else
                            If gvHideTimeMark = "Y" Then '2017-04-10
                                vsp.CtlText = mvLogoTXT & _T("桌次", "") & ":" & mvOrderPIDp & "-C" & Mid(mvOrderPID, Len(mvOrderPID) - 1, 2) & vbCrLf
                            Else
                                vsp.CtlText = mvLogoTXT & _T("桌次", "") & ":" & mvOrderPID & vbCrLf
                            End If
                        End If

                    End If

                End If
                ' Title spacing: when a logo indent is in use, an extra 300 is added so the next
                ' lines start below the logo, and three more spaces are added to the indent used
                ' for the first invoice head line.
                vsp.CurrentY = vsp.CurrentY + 200
                If mvLogoTXT <> "" Then
                    vsp.CurrentY = vsp.CurrentY + 300
                    mvLogoTXT = mvLogoTXT & "   "
                End If
                ' Body text is one point smaller than the configured check font size; the item
                ' table later switches to the full size.
                vsp.FontSize = CInt(miPrintCheckFontSize) - 1

                'print 上緣買受人資料
                Dim Bserial, mvBuyerTitle, mvBuyerName, mvBuyerAdd As String

                Bserial = ""
                mvBuyerTitle = ""
                mvBuyerName = ""
                mvBuyerAdd = ""

                If msPrintCheckInvHead = "Y" Then
                    ' Each InvHead parameter is uppercased only when GetParamValue reports it was
                    ' found; otherwise the empty default stays. The first line always prints, even
                    ' when empty, while the other three print only when non-empty.
                    If goFC.GetParamValue("InvHead0", Bserial) Then Bserial = UCase(Bserial)
                    If goFC.GetParamValue("InvHead1", mvBuyerTitle) Then mvBuyerTitle = UCase(mvBuyerTitle)
                    If goFC.GetParamValue("InvHead2", mvBuyerName) Then mvBuyerName = UCase(mvBuyerName)
                    If goFC.GetParamValue("InvHead3", mvBuyerAdd) Then mvBuyerAdd = UCase(mvBuyerAdd)

                    xMsg = mvLogoTXT & Bserial

                    vsp.CtlText = xMsg & vbCrLf

                    If mvBuyerTitle <> "" Then
                        xMsg = mvBuyerTitle
                        vsp.CtlText = xMsg & vbCrLf
                    End If

                    If mvBuyerName <> "" Then
                        xMsg = mvBuyerName
                        vsp.CtlText = xMsg & vbCrLf
                    End If

                    If mvBuyerAdd <> "" Then
                        xMsg = mvBuyerAdd
                        vsp.CtlText = xMsg & vbCrLf
                    End If

                End If

                If gvCustApp = "CYT" Then
                    xMsg = _T("日期", "") & ": " & gOPDate
                    vsp.Paragraph = xMsg
                    xMsg = _T("店別", "") & ": " & gStoreID
                    vsp.Paragraph = xMsg
                End If

                Dim mvCheckNo0 As Object = pvCheckNo
                ' Rewrites the printed check number. If the seventh character is "-", the first
                ' seven characters are kept, then "C", then the text from the ninth character, so
                ' the eighth character is replaced: "ABCDEF-123" becomes "ABCDEF-C23". Otherwise
                ' the first eight characters, "-C" and the last two are joined: "ABCDEFGH1234"
                ' becomes "ABCDEFGH-C34".
                If mvPrintCheckNoTime = "Y" Or gvHideTimeMark = "P" Then '2017-04-10
                    If Mid(pvCheckNo, 7, 1) = "-" Then
                        mvCheckNo0 = Mid(pvCheckNo, 1, 7) & "C" & Mid(pvCheckNo, 9)
                    Else
                        mvCheckNo0 = Mid(pvCheckNo, 1, 8) & "-C" & Mid(pvCheckNo, Len(pvCheckNo) - 1, 2)
                    End If
                End If

                ' This option replaces the check number with a short time code (hhmm) plus the
                ' last character of the check number. It uses the current time for an unsettled
                ' check and BillTime for a settled one, and overrides the rewrite above.
                If mvPrintCheckNoCheckNo = "Y" Then
                    If mvBillTime = "" Then
                        mvCheckNo0 = Format(Now(), "hhmm") & Mid(pvCheckNo, Len(pvCheckNo), 1)
                    Else
                        mvCheckNo0 = Format(mvBillTime, "hhmm") & Mid(pvCheckNo, Len(pvCheckNo), 1)
                    End If
                End If
                ' Unsettled checks (no BillTime) use the order number, print-time and staff
                ' labels. Settled checks add the pay type note and reprint flag after the number
                ' and use the receipt labels. The time text ends with spaces and no line break, so
                ' the staff ID follows on the same line.
                If mvBillTime = "" Then
                    If msPrintCheckNoNo <> "Y" Then
                        vsp.CtlText = _T("單號", "") & ":" & mvCheckNo0 & vbCrLf
                    End If
                    If mvPrintCheckNoTime <> "Y" Then
                        vsp.CtlText = _T("印單時間", "") & ":" & Format(Now(), "HH:mm") & "   "
                    End If
                    vsp.CtlText = _T("人員", "") & ":" & FixLenLeft(mvUserID, 6) & vbCrLf
                Else
                    If msPrintCheckNoNo <> "Y" Then
                        vsp.CtlText = _T("單號", "") & ":" & mvCheckNo0 & " " & mvPayTypeDscp & "" & pvRePrint & vbCrLf
                    End If
                    If mvPrintCheckNoTime <> "Y" Then
                        vsp.CtlText = _T("印單", "") & ":" & Format(Now(), "HH:mm") & "   "
                    End If
                    vsp.CtlText = _T("收款", "") & ":" & FixLenLeft(mvUserID, 6) & vbCrLf
                End If

                '顯示上緣附註 2021-11-10
                If msPrintCheckHRemark = "Y" Then
                    vSQL = "SELECT *"
                    vSQL = vSQL & " FROM ORDERH h "
                    vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
                    vSQL = vSQL & " order by OrderPID"
                    Dim xRs3 As FitsRS = goFC.Execute(vSQL, 0)
                    If Not xRs3.EOF Then
                        Dim mHRemark As String
                        mHRemark = xRs3("Remark") & ""
                        vsp.CtlText = mHRemark & vbCrLf
                    End If
                End If


                ' A customer number of 13 or more characters on a check with a pay type is treated
                ' as a card number and masked to its last four digits: a 16 character value prints
                ' as "[XXXX-XXXX-XXXX-" plus characters 13 to 16 and "]". Shorter values print in
                ' full.
                If mvCustNo <> "" Then
                    If Len(mvCustNo) >= 13 And mvPayType <> "" Then
                        vsp.CtlText = "[XXXX-XXXX-XXXX-" & Mid(mvCustNo, Len(mvCustNo) - 3, 4) & "]" & vbCrLf
                    Else
                        vsp.CtlText = "[" & mvCustNo & "]" & vbCrLf
                    End If
                End If
                vsp.FontBold = False
                Dim mvTBonusAmt As Decimal = 0
                Dim mvVCustName As String = ""
                Dim mvVAddr As String = ""
                Dim xrs4 As FitsRS = Nothing
                ' Without a VIP the guest count prints only when positive. With a VIP the Cust row
                ' is looked up once, and xrs4 stays open so the points line below can reuse it.
                ' That line is printed only if the row exists.
                If mvVIPNo = "" Then
                    If Val(mvCustTotal) > 0 Then
                        vsp.Paragraph = _T("客數", "") & ":" & mvCustTotal
                    End If
                Else
                    vSQL = "Select CustNo, CustName, TBonusAmt, Tel1, BillAddr1, BillAddr2, TPoint "
                    vSQL = vSQL & " From Cust"
                    vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo, False)
                    xrs4 = goFC.Execute(vSQL, 0)
                    If Not xrs4.EOF Then
                        mvVCustName = xrs4("CustName") & ""
                        mvTBonusAmt = Val(xrs4("TBonusAmt") & "")
                        mvVAddr = xrs4("Tel1") & "." & xrs4("BillAddr1") & xrs4("BillAddr2")
                    End If
                    If msPrintCheckVipName = "Y" Then
                        vsp.Paragraph = _T("客數", "") & ":" & mvCustTotal & " (VIP: " & mvVIPNo & " " & mvVCustName & ")"
                    Else
                        vsp.Paragraph = _T("客數", "") & ":" & mvCustTotal & " (VIP:" & mvVIPNo & ")"
                    End If
                    If Val(gdVIPPointRate) > 0 Or mvInvPrintPoint = "Y" Then '2018-05-18 顯示累積點數
                        If Not xrs4.EOF Then '2014-08-07 add
                            vsp.Paragraph = _T("累積點數", "") & ": " & xrs4("TPoint") & ""
                        End If
                    End If
                End If


                ' Prints the "/" joined invoice numbers gathered earlier, plus the C/N tails when
                ' any invoice had one; same condition as the invoice query.
                If mvBillTime <> "" And msPrintCheckInvNo = "Y" Then
                    xMsg = _T("發票號碼", "") & ": " & mvInvRemark
                    If mvInvTmpRemark <> "" Then
                        xMsg = xMsg & " C/N:" & mvInvTmpRemark
                    End If
                    vsp.Paragraph = xMsg
                End If


                '列印分割線標題
                mvTblFmt = "<2150#^650#>880"
                vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)


                vsp.TableBorder = TableBorderSettings.tbNone
                vsp.AddTable(mvTblFmt, "", "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("金額", "") & ";")
                vsp.FontBold = False
                vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
                vsp.CurrentY = vsp.CurrentY + 100

                '*** 列出點餐內容
                Dim mvItemNo As String
                Dim mvItemShow As String
                Dim mvItemType As String
                Dim mvServType As String
                Dim mvOrderRemark As String
                Dim xAmt As Decimal

                Dim mvNSAmt As Decimal
                Dim mvMsgOK As Boolean = False
                Dim mvNotND As Boolean = False

                vsp.FontSize = miPrintCheckFontSize
                mvDeductAmt = 0     '折扣
                vsp.TableBorder = TableBorderSettings.tbNone
                mvTblFmt = "2120#^650#>910"

                ' Three running item totals and two holding lists: mvBFAmt sums deposit
                ' deductions. arrNDMsg and arrNotNDMsg hold rows whose printing is deferred when
                ' ND grouping is on. mvNsItemTotalAmt and mvNsItemTotalAmt2 are the subtotals of
                ' normally printed and ND rows.
                Dim mvBFAmt As Decimal = 0
                Dim arrNDMsg As New List(Of String)
                Dim arrNotNDMsg As New List(Of String)
                Dim mvNDCnt As Integer = 0
                Dim mvNotNDCnt As Integer = 0
                Dim i2 As Integer = 0
                Dim mvNsItemTotalAmt As Decimal = 0
                Dim mvNsItemTotalAmt2 As Decimal = 0
                Do Until xRs2.EOF

                    mvMsgOK = False
                    mvNotND = False

                    mvItemNo = xRs2("ItemName") & ""
                    xUnit = xRs2("ItemType") & ""
                    xPrice = xRs2("PriceCap") & ""
                    mvPrice = Val(xRs2("Price") & "")
                    mvItemType = Val(xRs2("TypeNo") & "")
                    mvOrderQty = Val(xRs2("Qty") & "")
                    xAmt = Val(xRs2("Amt") & "")
                    Dim xOrderPID As String = xRs2("OrderPID") & ""
                    mvServType = xRs2("ServType") & ""
                    Dim xRKPType As String = xRs2("RefKPType") & ""
                    mvOrderRemark = xRs2("ItemName") & ""
                    '調整退菜數量顯示 2020-01-16
                    If msPrintCheckSort = "NR" Then
                        Dim xDelmark As String = xRs2("DelMark") & ""
                        If ValFS(xDelmark) > 0 Then
                            mvOrderQty = mvOrderQty - ValFS(xDelmark)
                            xAmt = mvOrderQty * mvPrice
                        End If
                    End If

                    ' For names ending in ")", a regular or small size caption is dropped so the
                    ' row shows only the name.
                    If Microsoft.VisualBasic.Right(mvItemNo, 1) = ")" Then
                        Select Case xPrice
                            Case _T("例", ""), _T("小", "")
                                xPrice = ""
                        End Select
                    End If

                    mvItemShow = mvItemNo

                    ' The service type tag is appended in brackets unless disabled or the order
                    ' prefix begins with a takeout or delivery label.
                    If mvServType <> "" Then
                        If mvChkNoServType <> "Y" Then
                            Select Case Mid(mvOrderPIDp, 1, 2)
                                Case _T("外賣", ""), _T("外帶", "")
                                Case _T("外送", "")
                                Case Else
                                    mvItemShow = mvItemShow & "[" & mvServType & "]"
                            End Select
                        End If
                    End If

                    ' A trailing "*" marks items with TypeNo 100 or more or unit "ND"; the same
                    ' test sends rows to the ND group when grouping is on.
                    If ValFS(mvItemType) >= 100 Or xUnit = "ND" Then
                        mvItemShow = mvItemShow & "*"
                    End If

                    '秀出併單 2020-01-16
                    If xOrderPID <> mvOrderPID Then
                        xMsg = " ." & _T("併單桌", "") & ":" & xOrderPID & ".##;"
                        vsp.AddTable(mvTblFmt, "", xMsg) '2016-12-28 narrow talbe
                        mvOrderPID = xOrderPID
                    End If

                    ' Zero quantity rows and zero amount rows whose name ends in ".." are never
                    ' printed and add to no total.
                    If mvOrderQty = 0 Then GoTo cont1

                    If xAmt = 0 And RightFS(mvItemNo, 2) = ".." Then GoTo cont1


                    Select Case xUnit
                        ' Set header units. In skip mode "Y", a zero-price header takes its price
                        ' from the numeric MenuItem Remark for the same name and type: Remark 350
                        ' with quantity 2 gives price 350 and amount 700. In mode "S", a name like
                        ' "Combo*120" shows "Combo" with price 120; a "*" in the first position is
                        ' ignored. Mode "F" drops zero amount headers. Header rows never add to
                        ' mvItemRow.
                        Case "S1", "SN"
                            Select Case msPrintCheckSkip
                                Case "Y"
                                    If mvPrice = 0 Then
                                        Dim mvSetAmt As Object = 0
                                        vSQL = "Select Remark From MenuItem"
                                        vSQL = vSQL & " Where ItemName = " & QuotStr(mvItemNo, False)
                                        vSQL = vSQL & "   And TypeNo = " & ValFS(mvItemType)

                                        xrs4 = goFC.Execute(vSQL, 0)
                                        If Not xrs4.EOF Then
                                            mvSetAmt = Val(xrs4("Remark") & "")
                                            If mvSetAmt > 0 Then
                                                mvPrice = mvSetAmt
                                                xAmt = mvPrice * mvOrderQty
                                            End If
                                        End If
                                    End If

                                Case "S"
                                    xiEnd = InStr(1, mvItemNo, "*", CompareMethod.Text)
                                    If xiEnd > 1 Then
                                        mvItemShow = Mid(mvItemNo, 1, xiEnd - 1)
                                        mvPrice = Val(Mid(mvItemNo, xiEnd + 1))
                                        xAmt = mvPrice * mvOrderQty
                                    End If

                                Case "F"
                                    If xAmt = 0 Then
                                        GoTo cont1
                                    End If
                            End Select

                        ' Set component units. Mode "Y" drops zero amount rows and priced rows
                        ' whose name starts with "^", and indents the rest with " -". Mode "S"
                        ' prints only components with a "*price" suffix. Mode "F" drops zero
                        ' amounts. Every other mode just indents. Rows with a nonnegative price
                        ' add their quantity to the item count.
                        Case "S2", "S3", "SX"
                            Select Case msPrintCheckSkip
                                Case "Y"
                                    If xAmt = 0 Then GoTo cont1
                                    If mvPrice > 0 And Mid(mvItemNo, 1, 1) = "^" Then GoTo cont1
                                    mvItemShow = " -" & mvItemShow
                                Case "S"
                                    xiEnd = InStr(1, mvItemNo, "*", CompareMethod.Text)
                                    If xiEnd > 1 Then
                                        mvItemShow = Mid(mvItemNo, 1, xiEnd - 1)
                                        mvPrice = Val(Mid(mvItemNo, xiEnd + 1))
                                        xAmt = mvPrice * mvOrderQty
                                    Else
                                        GoTo cont1
                                    End If
                                Case "F"
                                    If xAmt = 0 Then GoTo cont1
                                Case Else
                                    mvItemShow = " -" & mvItemShow
                            End Select

                            If mvPrice >= 0 Then
                                mvItemRow = mvItemRow + mvOrderQty
                            End If


                        ' Add-on and topping units are wrapped in parentheses and never counted in
                        ' mvItemRow. In mode "S", a row without a "*price" suffix is dropped when
                        ' its amount is zero or its name starts with "^".
                        Case "A1", "T1", "AN", "TN"

                            Select Case msPrintCheckSkip
                                Case "S"
                                    xiEnd = InStr(1, mvItemNo, "*", CompareMethod.Text)
                                    If xiEnd > 1 Then
                                        mvItemShow = Mid(mvItemNo, 1, xiEnd - 1)
                                        mvPrice = Val(Mid(mvItemNo, xiEnd + 1))
                                        xAmt = mvPrice * mvOrderQty
                                    Else
                                        If xAmt = 0 Then GoTo cont1
                                        If Mid(mvItemNo, 1, 1) = "^" Then GoTo cont1
                                    End If
                                Case "Y"
                                    If xAmt = 0 Then GoTo cont1
                                    If mvPrice > 0 And Mid(mvItemNo, 1, 1) = "^" Then GoTo cont1
                                Case "F"
                                    If xAmt = 0 Then GoTo cont1
                            End Select
                            mvItemShow = " (" & mvItemShow & ") "

                        ' "NT" rows add their amount to the tax-free total, whatever their price
                        ' sign, and are then printed like ordinary items.
                        Case "NT"
                            mvNSTotAmt = mvNSTotAmt + xAmt

                            If mvPrice >= 0 Then
                                mvItemRow = mvItemRow + mvOrderQty
                            End If

                        Case Else

                            Select Case msPrintCheckSkip
                                Case "F"
                                    If xAmt = 0 Then GoTo cont1
                            End Select

                            If mvPrice >= 0 Then
                                mvItemRow = mvItemRow + mvOrderQty
                            End If

                    End Select

                    Dim xRc As String = ""
                    ' Negative-price rows are sorted into one total in a fixed order: deposit
                    ' deduction rows go to mvBFAmt and are never printed. Then, when deduction-pay
                    ' is on, non-expense rows without RefKPType go to mvDeductAmt and are listed
                    ' by name after the totals. When deduction detail is hidden, they go to
                    ' mvNSAmt unprinted. Otherwise they are summed into mvNSAmt and still printed
                    ' with their remark.
                    If mvPrice < 0 Then
                        If mvItemNo = _T("訂金抵扣", "") Then
                            mvBFAmt = mvBFAmt + Val(xAmt)
                            GoTo cont1
                        End If
                        If msPrintCheckDeductPay = "Y" Then
                            If mvItemNo <> _T("支出", "") Then
                                If xRKPType = "" Then
                                    mvDeductAmt = mvDeductAmt + Val(xAmt)
                                    GoTo cont1
                                End If
                            End If
                        End If


                        If mvChkNoDeductDetail = "Y" Then
                            If mvItemNo <> _T("支出", "") Then
                                Select Case xUnit
                                    Case "IA", "NS", "SN", "SX"
                                        mvNSAmt = mvNSAmt + Val(xAmt)
                                        GoTo cont1
                                    Case Else
                                        If xRKPType = "" Then
                                            mvNSAmt = mvNSAmt + Val(xAmt)
                                            GoTo cont1
                                        End If
                                End Select
                            End If
                        End If

                        If msPrintCheckSort = "Y" Then
                            If mvItemNo <> _T("支出", "") Then
                                Select Case xUnit
                                    Case "IA", "NS", "SN", "SX"
                                        mvNSAmt = mvNSAmt + Val(xAmt)
                                    Case Else
                                        If xRKPType = "" Then
                                            mvNSAmt = mvNSAmt + Val(xAmt)
                                        End If
                                End Select
                            End If
                            ' In grouped mode a printed row may stand for several ORDERI rows, so
                            ' the remarks of every matching row (same order, name and price) are
                            ' joined without separators.
                            vSQL = "Select Remark, Amt "
                            vSQL = vSQL & " From ORDERI"
                            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                            vSQL = vSQL & "   AND OrderPID = " & QuotStr(xOrderPID, False)
                            vSQL = vSQL & "   AND ItemName = " & QuotStr(mvItemNo, False)
                            vSQL = vSQL & "   AND Price = " & Val(mvPrice)
                            vSQL = vSQL & " order by OrderTime"
                            xrs4 = goFC.Execute(vSQL, 0)
                            Do While Not xrs4.EOF
                                xRc = xRc & xrs4("Remark")
                                xrs4.MoveNext()
                            Loop
                        Else
                            If mvItemNo <> _T("支出", "") Then
                                Select Case xUnit
                                    Case "IA", "NS", "SN", "SX"
                                        mvNSAmt = mvNSAmt + xAmt
                                    Case Else
                                        If xRKPType = "" Then
                                            mvNSAmt = mvNSAmt + xAmt
                                        End If

                                End Select
                            End If
                            xRc = xRs2("Remark") & ""
                        End If


                    Else

                        ' A "NI" RefKPType marks a pre-collected amount. It is totaled separately,
                        ' shown in its own line and subtracted from the order amount.
                        If xRKPType = "NI" Then
                            mvNSChkItemAmt = mvNSChkItemAmt + xAmt
                        End If

                        If msPrintCheckItemRemark = "Y" Then
                            ' In grouped mode, remarks are collected from the underlying rows with
                            ' a positive quantity that are not fully returned (Qty equal to
                            ' DelMark) and joined with "/". In other modes the row's own remark is
                            ' used.
                            If msPrintCheckSort = "Y" Then
                                xRc = ""
                                vSQL = "Select Qty, DelMark , Remark "
                                vSQL = vSQL & " From ORDERI"
                                vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                                vSQL = vSQL & "   AND OrderPID = " & QuotStr(xOrderPID, False)
                                vSQL = vSQL & "   AND ItemName = " & QuotStr(mvItemNo, False)
                                vSQL = vSQL & "   AND TypeNo = " & ValFS(mvItemType)
                                vSQL = vSQL & "   AND Price = " & ValFS(mvPrice)
                                vSQL = vSQL & "   AND Qty > 0 "
                                xrs4 = goFC.Execute(vSQL, 0)
                                Do While Not xrs4.EOF
                                    Dim OrderQty4 As Decimal

                                    OrderQty4 = ValFS(xrs4("Qty") & "")
                                    Dim DelMark4 As Decimal
                                    DelMark4 = Val(xrs4("DelMark") & "")
                                    '調整退菜數量顯示 2020-01-16
                                    If OrderQty4 = DelMark4 Then
                                    Else
                                        If xRc = "" Then
                                            xRc = xrs4("Remark") & ""
                                        Else
                                            xRc = xRc & "/" & xrs4("Remark")
                                        End If
                                    End If
                                    xrs4.MoveNext()
                                Loop
                            Else
                                xRc = xRs2("Remark") & ""
                            End If
                        End If

                    End If '*** mvPrice < 0 ***

                    ' Builds the row text "name#quantity#amount;". A market-price caption shows
                    ' the unit price in parentheses, for example "Fish(480)#1#480;". Any other
                    ' caption is joined with "-".
                    xMsg = ""
                    If xPrice = "" Then
                        xMsg = xMsg & mvItemShow & "#"
                    Else
                        If xPrice = _T("時價", "") Then
                            xMsg = xMsg & mvItemShow & "(" & mvPrice & ")#"
                        Else
                            xMsg = xMsg & mvItemShow & "-" & xPrice & "#"
                        End If
                    End If
                    xMsg = xMsg & mvOrderQty & "#"
                    xMsg = xMsg & xAmt & ";"
                    '分印 Menu Item 狀態 '2017-04-26
                    If msPrintCheckGroupND = "Y" Then

                        If ValFS(mvItemType) >= 100 Or xUnit = "ND" Then
                            mvMsgOK = True
                        End If
                        If RightFS(mvItemNo, 3) = "*ND" Then
                            mvMsgOK = True
                        End If

                        If mvPrice < 0 And xRKPType = "" Then
                            mvMsgOK = False
                            mvNotND = True
                        End If

                        If mvMsgOK = True Then
                            mvNDCnt = mvNDCnt + 1
                            arrNDMsg.Add(xMsg)
                            mvNsItemTotalAmt2 = mvNsItemTotalAmt2 + xAmt
                            GoTo cont1
                        ElseIf mvNotND = True Then
                            mvNotNDCnt = mvNotNDCnt + 1
                            arrNotNDMsg.Add(xMsg)
                            GoTo cont1
                        Else
                            mvNsItemTotalAmt = mvNsItemTotalAmt + xAmt
                        End If
                    End If


                    vsp.AddTable(mvTblFmt, "", xMsg)
                    ' The remark prints as a single wide cell under its item, in brackets.
                    If xRc <> "" Then vsp.AddTable("3600", "", "  [" & xRc & "]")
cont1:
                    xRs2.MoveNext()
                Loop

                '3600限制，長度需要修正 2016-12-28
                If mvNDCnt + mvNotNDCnt > 0 Then
                    vsp.DrawLine(mvXLT + 1000, vsp.CurrentY, mvXLT + mvWidth - 200, vsp.CurrentY)
                    xMsg = _T("小計: ", "") & mvNsItemTotalAmt & "  ;"
                    vsp.AddTable(">3600;", "", xMsg)
                End If

                If mvNDCnt > 0 Then
                    For i2 = 0 To mvNDCnt - 1
                        xMsg = arrNDMsg(i2)
                        vsp.AddTable(mvTblFmt, "", xMsg)
                    Next
                    vsp.DrawLine(mvXLT + 1000, vsp.CurrentY, mvXLT + mvWidth - 200, vsp.CurrentY)
                    xMsg = _T("小計: ", "") & mvNsItemTotalAmt2 & "  ;"
                    vsp.AddTable(">3600;", "", xMsg)
                End If
                If mvNotNDCnt > 0 Then
                    For i2 = 0 To mvNotNDCnt - 1
                        xMsg = arrNotNDMsg(i2)
                        vsp.AddTable(mvTblFmt, "", xMsg)
                    Next
                End If

                vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
                ' The portion count line uses mvItemRow, which includes set components, "NT" and
                ' plain items with nonnegative price, not set headers or add-ons.
                If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
                    '顯示菜色份數 小計
                    xMsg = "<" & _T("合計", "") & ":" & mvItemRow & _T("份", "") & ">"

                    vsp.Paragraph = xMsg

                End If
                Dim PrnNSREMARK As String = ""
                PrnNSREMARK = GetSetting("AP7", "KP", "chkCheckFreeRemark", "")
                ' Only in grouped mode, and not in skip mode "F", the rows left out of the item
                ' query (nonzero price, zero amount) are listed as free items. The optional remark
                ' grouping splits them by remark. The third cell shows the remark or the treat
                ' label instead of an amount.
                If msPrintCheckSort = "Y" And msPrintCheckSkip <> "F" Then
                    If PrnNSREMARK = "Y" Then
                        vSQL = "SELECT i.OrderPID "
                        vSQL = vSQL & "   , i.ItemName"
                        vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price, i.Remark "
                        vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
                        vSQL = vSQL & " FROM ORDERI i "
                        vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
                        vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "
                        vSQL = vSQL & " GROUP BY i.OrderPID"
                        vSQL = vSQL & "   , i.ItemName"
                        vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price, i.Remark "
                        vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType, i.Remark"
                    Else
                        vSQL = "SELECT i.OrderPID "
                        vSQL = vSQL & "   , i.ItemName"
                        vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price"
                        vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
                        vSQL = vSQL & " FROM ORDERI i "
                        vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
                        vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "
                        vSQL = vSQL & " GROUP BY i.OrderPID"
                        vSQL = vSQL & "   , i.ItemName"
                        vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
                        vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType"
                    End If

                    Dim xRs6 As FitsRS = goFC.Execute(vSQL, 0)
                    Dim mvNSAmt3 As Decimal
                    Dim mvRcode As String
                    Do Until xRs6.EOF
                        mvItemNo = xRs6("ItemName") & ""
                        xPrice = xRs6("PriceCap") & ""
                        mvOrderQty = Val(xRs6("Qty") & "")
                        mvPrice = Val(xRs6("Price") & "")
                        ' The notional value is quantity times price: 2 at 80 shows "(160)" after
                        ' the name, unless free amounts are hidden, in which case it becomes 0 and
                        ' no value is shown.
                        mvNSAmt3 = mvOrderQty * mvPrice
                        If PrnNSREMARK = "Y" Then
                            mvRcode = xRs6("Remark") & ""
                        Else
                            mvRcode = ""
                        End If
                        Dim PrcRk As String = ""
                        If mvRcode = "" Then
                            PrcRk = _T("招待", "")
                        Else
                            PrcRk = mvRcode
                        End If

                        If mvOrderQty = 0 Then GoTo cont1r
                        If mvPrintCheckNoFreeAmt = "Y" Then
                            mvNSAmt3 = 0
                        End If
                        xMsg = ""
                        If xPrice = "" Then
                            xMsg = xMsg & mvItemNo
                        Else
                            xMsg = xMsg & mvItemNo & "-" & xPrice
                        End If
                        If mvNSAmt3 > 0 Then
                            xMsg = xMsg & "(" & mvNSAmt3 & ")#"
                        Else
                            xMsg = xMsg & "#"
                        End If
                        xMsg = xMsg & mvOrderQty & "#"
                        xMsg = xMsg & PrcRk & ";"
                        vsp.AddTable(mvTblFmt, "", xMsg)
cont1r:
                        xRs6.MoveNext()
                    Loop
                End If
                vsp.CurrentY = vsp.CurrentY + 100

                vsp.FontSize = 14
                vsp.FontBold = True
                vsp.TableBorder = TableBorderSettings.tbNone
                vsp.TextAlign = 6
                ' Totals use two right-aligned cells of 1800 and 1700 in bold 14 point.
                mvTblFmt = ">1800#>1700;"
                ' The pre-collected amount is shown on its own line and removed from mvOrderAmt,
                ' so the spending line and later totals exclude it. The sales total adds it back.
                If mvNSChkItemAmt <> 0 Then
                    xMsg = _T("預代收", "") & ":" & "#" & Format(mvNSChkItemAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                    mvOrderAmt = mvOrderAmt - mvNSChkItemAmt
                End If
                ' Spending is the order amount minus the deduction and deposit sums. Because those
                ' sums come from negative-price rows, an order amount of 1000 with sums of -100
                ' and -200 prints 1300.
                If mvNSAmt + mvBFAmt <> 0 Then
                    xMsg = _T("消費額", "") & ":" & "#" & Format(mvOrderAmt - mvNSAmt - mvBFAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                Else
                    xMsg = _T("消費額", "") & ":" & "#" & Format(mvOrderAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                End If


                If Val(mvService) > 0 Then
                    xMsg = _T("服務費", "") & ":" & "#" & Format(mvService, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                End If

                ' A positive discount prints as a negative line. When the check remark is longer
                ' than three characters it replaces the label, a shorter non-empty remark is added
                ' in parentheses, and the setting suppresses the remark entirely.
                If Val(mvDiscount) > 0 Then
                    If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then
                        xMsg = _T("折扣", "") & ":" & "#-" & Format(mvDiscount, gAmtFmt) & _T("元", "") & ";"
                    Else
                        If Len(mvTmpRemark) > 3 Then
                            xMsg = "(" & mvTmpRemark & ")" & "#-" & Format(mvDiscount, gAmtFmt) & _T("元", "") & ";"
                        Else
                            If mvTmpRemark = "" Then
                                xMsg = _T("折扣", "") & ":" & "#-" & Format(mvDiscount, gAmtFmt) & _T("元", "") & ";"
                            Else
                                xMsg = _T("折扣", "") & ":" & "(" & mvTmpRemark & ")" & "#-" & Format(mvDiscount, gAmtFmt) & _T("元", "") & ";"
                            End If
                        End If
                    End If
                    vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                End If

                ' A negative discount is a member price adjustment and prints as a positive
                ' amount.
                If Val(mvDiscount) < 0 Then
                    xMsg = _T("會員調價", "") & ":" & "#" & Format(mvDiscount * (-1), gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                End If

                '列印菜色的金額
                If GetSetting("AP7", "KP", "chkPrintSalesTotal", "") = "Y" Then
                    ' The sales total adds back the pre-collected amount subtracted above: with
                    ' order 900 after removing 100 pre-collected, discount 50, no deductions and
                    ' service 90, it prints 900 + 100 - 50 + 90 = 1040. It is drawn with a top
                    ' border, which is then turned off.
                    xMsg = "  " & _T("合計", "") & ":" & "#" & Format(mvOrderAmt + mvNSChkItemAmt - mvDiscount - mvNSAmt - mvBFAmt + mvService, gAmtFmt) & _T("元", "") & ";"
                    vsp.TableBorder = TableBorderSettings.tbTop
                    vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                    vsp.TableBorder = TableBorderSettings.tbNone

                End If

                '列印"抵扣額"
                If mvNSAmt <> 0 Then
                    xMsg = _T("抵扣額", "") & ":" & "#" & Format(mvNSAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                End If

                If mvBFAmt <> 0 Then
                    xMsg = _T("訂金抵扣", "") & ":" & "#" & Format(mvBFAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                End If

                If Val(mvTax) > 0 Then '20080519
                    xMsg = mvTaxCap & "#" & Format(mvTax, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                End If

                '列印"金幣消費"
                If Val(mvCheckDeductAmt) <> 0 Then
                    xMsg = gvDeductAmtCap & "#-" & Format(mvCheckDeductAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                End If

                '結帳金額
                vsp.TableBorder = TableBorderSettings.tbTop
                ' The check amount from OCHECK is printed as is, with a top rule; it is not
                ' recomputed from the lines above.
                xMsg = _T("結帳額", "") & ":" & "#" & Format(mvCheckAmt, gAmtFmt) & _T("元", "") & ";"
                vsp.AddTable(mvTblFmt, "", xMsg, "", "", True)
                vsp.TableBorder = TableBorderSettings.tbNone

                If mvPrintCheckNTAmt = "Y" Then
                    ' The taxable part is the check amount less the "NT" total: check 1000 with
                    ' 200 tax-free prints 200 and 800.
                    xMsg = _T("免稅金額", "") & ": " & mvNSTotAmt & ", " & _T("應稅", "") & ": " & mvCheckAmt - mvNSTotAmt
                    vsp.FontSize = 11
                    vsp.CurrentX = mvXLT + 50
                    vsp.CurrentY = vsp.CurrentY + 50
                    vsp.Paragraph = xMsg
                End If

                ' The deductions held back from the item table are listed per item name using the
                ' same tests: negative price, empty RefKPType, not the expense item.
                If mvDeductAmt <> 0 Then

                    vSQL = "SELECT  i.ItemName"
                    vSQL = vSQL & "  , Sum(Amt) as Amt "
                    vSQL = vSQL & " FROM ORDERI i "
                    vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
                    vSQL = vSQL & "   AND (i.Price < 0 ) "
                    vSQL = vSQL & "   AND (i.refkptype = ''  ) "
                    vSQL = vSQL & "   AND i.itemname <>  " & QuotStr(_T("支出", ""), False)
                    vSQL = vSQL & " GROUP BY i.ItemName"
                    vSQL = vSQL & " ORDER BY i.ItemName"
                    Dim xRs6 As FitsRS = goFC.Execute(vSQL, 0)
                    vsp.FontSize = 11
                    vsp.CurrentX = mvXLT + 50
                    vsp.CurrentY = vsp.CurrentY + 50

                    Do Until xRs6.EOF
                        xMsg = "("
                        xMsg = xMsg & xRs6("itemname") & ":" & FormatFS(xRs6("Amt"), "#,##0")
                        xMsg = xMsg & ")"
                        vsp.Paragraph = xMsg
                        xRs6.MoveNext()
                    Loop
                End If

                '*** 列印付款狀況 ***
                Dim mvPayType1, mvPayType2, mvPayType3, mvPayType4 As String
                mvPayType1 = ""
                mvPayType2 = ""
                mvPayType3 = ""
                mvPayType4 = ""

                vsp.FontSize = 11
                vsp.CurrentX = mvXLT + 50
                vsp.CurrentY = vsp.CurrentY + 50

                ' Pay type "X" (split payment) always prints a breakdown: cash if nonzero, then
                ' each of the four pay amounts that is positive, named by getMainPayType. A single
                ' pay type prints the same breakdown only when cash was also taken. For CYT
                ' otherwise, one line prints with the full check amount.
                If mvPayType = "X" Then
                    getMainPayType(mvPayType1, mvPayType2, mvPayType3, mvPayType4)
                    xMsg = "("
                    If mvCashAmt <> 0 Then
                        xMsg = xMsg & _T("現金", "") & ":" & Format(mvCashAmt, "#,##0") & " "
                    End If

                    If xPayAmt1 > 0 Then
                        xMsg = xMsg & mvPayType1 & ":" & Format(xPayAmt1, "#,##0") & " "
                    End If

                    If xPayAmt2 > 0 Then
                        xMsg = xMsg & mvPayType2 & ":" & Format(xPayAmt2, "#,##0") & " "
                    End If
                    If xPayAmt3 > 0 Then
                        xMsg = xMsg & mvPayType3 & ":" & Format(xPayAmt3, "#,##0") & " "
                    End If

                    If xPayAmt4 > 0 Then
                        xMsg = xMsg & mvPayType4 & ":" & Format(xPayAmt4, "#,##0")
                    End If
                    xMsg = xMsg & ")"
                    vsp.Paragraph = xMsg
                Else
                    If mvPayType <> "" And mvCashAmt <> 0 Then
                        '*** 付款方式 ***
                        getMainPayType(mvPayType1, mvPayType2, mvPayType3, mvPayType4)
                        xMsg = "("
                        If mvCashAmt <> 0 Then
                            xMsg = xMsg & _T("現金", "") & ":" & Format(mvCashAmt, "#,##0") & " "
                        End If

                        If xPayAmt1 > 0 Then
                            xMsg = xMsg & mvPayType1 & ":" & Format(xPayAmt1, "#,##0") & " "
                        End If

                        If xPayAmt2 > 0 Then
                            xMsg = xMsg & mvPayType2 & ":" & Format(xPayAmt2, "#,##0") & " "
                        End If
                        If xPayAmt3 > 0 Then
                            xMsg = xMsg & mvPayType3 & ":" & Format(xPayAmt3, "#,##0") & " "
                        End If

                        If xPayAmt4 > 0 Then
                            xMsg = xMsg & mvPayType4 & ":" & Format(xPayAmt4, "#,##0")
                        End If
                        xMsg = xMsg & ")"
                        vsp.Paragraph = xMsg
                    Else
                        Select Case gvCustApp
                            Case "CYT"
                                xMsg = "(" & mvPayTypeCName & ":" & Format(mvCheckAmt, "#,##0") & ")"
                                vsp.Paragraph = xMsg
                        End Select
                    End If
                End If


                '顯示找零
                Dim xChangeMsg As Object
                ' The change text from the caller is printed only for settled checks and when
                ' change printing is enabled.
                If msPrintCheckChange = "Y" And mvBillTime <> "" Then
                    If pvChangeMsg = "" Then
                        xChangeMsg = ""
                    Else
                        xChangeMsg = pvChangeMsg
                    End If
                    If xChangeMsg <> "" Then
                        vsp.Paragraph = xChangeMsg
                    End If
                End If

                vsp.FontBold = True
                vsp.TextAlign = 6
                vsp.FontSize = 10
                vsp.CurrentY = vsp.CurrentY + 250

                vsp.FontSize = 10


                ' Up to four footer remarks print in order, each only when set; the space above
                ' them is added only when the first one is present.
                If mvSlipRemark1 <> "" Then
                    vsp.CurrentY = vsp.CurrentY + 100
                    vsp.Paragraph = " " & mvSlipRemark1
                End If

                If mvSlipRemark2 <> "" Then
                    vsp.Paragraph = " " & mvSlipRemark2
                End If

                If mvSlipRemark3 <> "" Then
                    vsp.Paragraph = " " & mvSlipRemark3
                End If

                If mvSlipRemark4 <> "" Then
                    vsp.Paragraph = " " & mvSlipRemark4
                End If

                vsp.CurrentY = vsp.CurrentY + 100
                vsp.FontSize = 10
                Dim AddEntertime As Object = ""
                ' Seating time is the FileDate of the earliest ORDERH row for this check, shown as
                ' HH:mm before the general slip remark.
                If mvPrintCheckEnterTime = "Y" Then
                    vSQL = "SELECT *"
                    vSQL = vSQL & " FROM ORDERH h "
                    vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
                    vSQL = vSQL & " order by FileDate "
                    Dim xRs3 As FitsRS = goFC.Execute(vSQL, 0)
                    If Not xRs3.EOF Then
                        AddEntertime = "<" & _T("入座時間", "") & ":" & FormatFS(xRs3("FileDate"), "HH:mm") & ">"
                    End If
                End If
                vsp.CurrentX = mvXLT + 50
                vsp.FontBold = False
                vsp.FontSize = 10

                vsp.Paragraph = AddEntertime & " " & mvSlipRemark

                ' For LYSG the current time is printed with an end-of-meal time 90 minutes later:
                ' printed at 18:10 it shows 19:40.
                If gvCustApp = "LYSG" Then
                    vsp.Paragraph = "出單時間: " & Format(System.DateTime.Now, "HH:mm")
                    vsp.Paragraph = "用餐時間: " & Format(DateAdd(DateInterval.Minute, 90, System.DateTime.Now), "HH:mm")
                End If

                'VC 卡號
                If gsBatchKey <> "" Then
                    mvVcardBatchKey = 1
                End If

                If mvVcardBatchKey > 0 Then

                    vsp.CurrentY = vsp.CurrentY + 100
                    vsp.FontBold = False
                    vsp.FontSize = 11

                    Dim mvCardAmt As Decimal
                    Dim mvCardBalance As Decimal
                    Dim MyTxnName As String
                    Dim MyCardRemark As String

                    If GetTxnLog_VCard(mvVIPNo, pvCheckNo, MyTxnName, mvCardAmt, mvCardBalance, MyTxnNo, MyCardRemark) = False Then
                        vsp.Paragraph = "VIP: " & mvVIPNo & "/" & mvOrderPID
                    Else
                        ' Stored-value transactions and their reversals print the current and
                        ' previous balance. Points transactions print the remark before the
                        ' current and previous points. Any other transaction name prints the
                        ' transaction number instead.
                        Select Case MyTxnName
                            Case _T("抵扣", ""), _T("加值", ""), _T("抵扣沖正", ""), _T("加值沖正", "")
                                vsp.Paragraph = _T(" 會員卡號: ", "") & mvVIPNo
                                vsp.Paragraph = _T(" 本期餘額: ", "") & mvCardBalance
                                vsp.Paragraph = _T(" 上期餘額: ", "") & mvCardAmt
                                If Trim(MyCardRemark) <> "" Then
                                    vsp.Paragraph = MyCardRemark
                                End If
                            Case _T("加點", ""), _T("扣點", ""), _T("加點沖正", ""), _T("扣點沖正", "")
                                vsp.Paragraph = _T(" 會員卡號: ", "") & mvVIPNo
                                If Trim(MyCardRemark) <> "" Then
                                    vsp.Paragraph = MyCardRemark
                                End If
                                vsp.Paragraph = _T(" 本期點數: ", "") & mvCardBalance
                                vsp.Paragraph = _T(" 上期點數: ", "") & mvCardAmt
                            Case Else
                                vsp.Paragraph = _T(" 會員卡號: ", "") & mvVIPNo
                                vsp.Paragraph = _T(" 交易備註: ", "") & MyTxnNo
                        End Select
                    End If
                End If

                ' 列印其他客資 2022-07-21
                If mvVIPNo <> "" Then
                    Dim xCustAddr As String
                    xCustAddr = goFC.Param("PrintCheckCustAddr", "")
                    If xCustAddr = "Y" Then
                        Dim xCustPhone, xCustName, xCustAddr1, xCustAddr2, xCustRemark, xCustRemark1 As String

                        xCustPhone = ""
                        xCustAddr1 = ""
                        xCustAddr2 = ""
                        xCustName = ""
                        xCustRemark = ""
                        xCustRemark1 = ""

                        vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark, Remark1 From Cust "
                        vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo, False)
                        xRs2 = goFC.Execute(vSQL, 0)
                        If Not xRs2.EOF Then
                            xCustName = xRs2("CustName") & ""
                            xCustPhone = xRs2("Tel1") & ""
                            xCustAddr1 = xRs2("BillAddr1") & ""
                            xCustAddr2 = xRs2("BillAddr2") & ""
                            xCustRemark1 = xRs2("Remark1") & ""
                            xCustRemark = xRs2("Remark") & "" '08/29 add
                        End If
                        vsp.Paragraph = "."
                        vsp.Paragraph = _T("客戶", "") & ":" & xCustName
                        vsp.Paragraph = _T("電話", "") & ":" & xCustPhone
                        vsp.Paragraph = _T("地址", "") & ":" & xCustAddr1 & "" & xCustAddr2
                        vsp.Paragraph = _T("備註", "") & ":" & xCustRemark & "" & xCustRemark1
                    End If
                End If


                ' For check type "R", the member name, accumulated spending (TPoint) and expiry
                ' are printed. A note states that the total does not yet include this check.
                If gvCustCheckType = "R" And mvVIPNo <> "" Then
                    vSQL = "Select * "
                    vSQL = vSQL & " From Cust"
                    vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo, False)
                    xrs4 = goFC.Execute(vSQL, 0)
                    If Not xrs4.EOF Then
                        vsp.CurrentY = vsp.CurrentY + 100
                        vsp.FontBold = False
                        vsp.FontSize = 11
                        vsp.Paragraph = " " & _T("會員名稱", "") & ": " & xrs4("CustName") & ""
                        vsp.Paragraph = " " & _T("累積消費", "") & ": " & xrs4("TPoint") & ""
                        vsp.Paragraph = " (" & _T("未含本次結帳金額", "") & ")"
                        vsp.Paragraph = " " & _T("有效期限", "") & ": " & xrs4("GoodThru") & ""
                    End If
                End If
                ' After EndDoc the table border is set back to 4 so the next job using vsp does
                ' not inherit the tbNone setting.
                vsp.EndDoc()
                vsp.TableBorder = 4
                ' In preview mode the form is opened as a dialog, so this call returns only after
                ' the user closes it.
                If vsp.Preview = True Then
                    vMsg = _T("結帳單印表完成", "") & ".."
                    lblMsg.Text = vMsg
                    Call DoEvents()
                    Me.ShowDialog()
                End If

                Call DoEvents()
                PrintCheckS1 = True
            End If

        End If

' Any runtime error jumps to ErrH, which logs it with ErrorProc and resumes at the next statement.
' A failing step is therefore skipped and printing continues, and the function can still reach the
' True assignment.
ExitF:
        On Error Resume Next
        Exit Function
ErrH:
        ErrorProc("frmTM88_PrintCheckS1")
        Resume Next
    End Function

End Class
