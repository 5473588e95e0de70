' Prints two order documents from the PO_H header and PO_I item tables through the form's shared
' vsp print control. Print_PH lays out a narrow slip whose column widths depend on a registry
' setting, counts lines and quantities, and discards its document if it stops early. Print_PO
' prints a full order or shipping form with a bordered item table and sends it to the printer.
' Both look up the header row first, stop before starting a document when it is missing, and read
' items ordered by ListNo. Option Compare Text makes the string comparisons here, including
' item-type cases and the separator test, case-insensitive.
Option Compare Text

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only after the slip reaches EndDoc; a missing header, no item rows or a runtime
    ''' error leave the default False.
    ''' </summary>
    Public Function Print_PH(ByVal psPrinter As String, ByVal psOrderNo As String) As Boolean
        ' Errors go to ShowError, which logs through ErrorProc and then jumps to EndProc so an
        ' open document is still discarded.
        On Error GoTo ShowError

        Dim X, mPW, mFirst, mSales, mLine, mSC As Integer
        Dim mFT, mItemName, mItemType As String
        Dim mPriceCap, mTel As String
        Dim mKey, mItemRemark As String
        Dim mDate, mSTime, mCustName, mShipAddr, mRemark, mPH58 As String, mSP As String
        Dim mPrice, mAmt, mUnitPrice As Decimal
        Dim oRsH, oRsI As FitsRS
        Dim mMsg As String
        Dim mDocOpen As Boolean

        ' Only the value Y (or y, under text compare) selects the narrow layout with rule width
        ' 2800 and narrower columns; any other value, including an unset key, uses width 3600.
        mPH58 = GetSetting("AP7", "KP", "PrintCheck58mm", "")
        If mPH58 = "Y" Then
            mPW = 2800
            mFT = "<1610#^490#>660"
        Else
            mPW = 3600
            mFT = "<2250#^700#>700"
        End If

        ' A missing printer is only logged; printing continues to whatever device vsp already has.
        If IsPrinterInstalled(psPrinter) = True Then
            vsp.Device = psPrinter
        Else
            mMsg = "Print_PH" & _T("出單機未安裝", "") & ":" & psPrinter
            WriteLog(mMsg)
        End If
        vSQL = "Select * From PO_H "
        vSQL = vSQL & " Where orderno = " & QuotStr(psOrderNo, False)
        oRsH = goFC.Execute(vSQL, 0)
        ' No header row jumps to EndProc before StartDoc, so mDocOpen is still False and nothing
        ' is killed.
        If oRsH.EOF = True Then
            GoTo EndProc
        End If
        mCustName = oRsH("CustName") & ""
        mTel = oRsH("ShipTel2") & ""
        mShipAddr = oRsH("ShipAddr") & ""
        mRemark = oRsH("Remark") & ""
        mDate = oRsH("ShipDate") & ""
        mSTime = oRsH("ShipTime") & ""
        mSP = oRsH("ShipCustName") & ""
        ' ShipCustName is kept only when its first two characters match the localized prefix;
        ' otherwise InvCustName is printed after the date.
        If Mid(mSP, 1, 2) <> _T("預點", "") Then
            mSP = oRsH("InvCustName") & ""
        End If
        With vsp
            .DocName = _T("預點單", "")
            .StartDoc()
            ' Marks the document as started but not finished, which tells EndProc to KillDoc it on
            ' any early exit.
            mDocOpen = True
            .TextAlign = 6
            .FontName = _T("新細明體", "")
            .FontSize = 14
            .FontBold = False
            .Paragraph = " << " & _T("預點單", "") & " >>"
            .LineSpacing = 110
            .SpaceBefore = 50
            ' "#" separates columns and ";" ends a row; mFT and every row string built below rely
            ' on this.
            .TableSep = "#;"
            .FontSize = 12
            .CurrentY = .CurrentY + 100
            .Paragraph = " "
            .Paragraph = " 日期單號: " & mDate & " " & mSP
            .Paragraph = " 交貨時間: " & mSTime
            .Paragraph = " 印單時間: " & FormatFS(Now, "yyyy/MM/dd  HH:mm:ss")
            .CurrentY = .CurrentY + 100
            .DrawLine(.MarginLeft, .CurrentY, .MarginLeft + mPW, .CurrentY)
            .CurrentY = .CurrentY + 100
            .TextAlign = 6
            mKey = _T("  品 名#數量#金額;", "")
            .TableBorder = 0
            .FontBold = True
            .AddTable(mFT, "", mKey)
            .FontBold = False
            .DrawLine(.MarginLeft, .CurrentY, .MarginLeft + mPW, .CurrentY)
            .CurrentY = .CurrentY + 100
            .TextAlign = 11
            .FontSize = 13
            .FontBold = False
            ' mSales sums counted quantities, mFirst the quantities flagged as the first group,
            ' mLine the counted lines and mAmt the printed amounts.
            mSales = 0
            mAmt = 0
            mFirst = 0
            mLine = 0
            vSQL = "Select * From PO_I "
            vSQL = vSQL & " Where orderno = " & QuotStr(psOrderNo, False)
            vSQL = vSQL & " Order by listno "
            oRsI = goFC.Execute(vSQL, 0)
            ' The document is already open here, so an order with no items leaves through EndProc,
            ' which discards the page and returns False.
            If oRsI.EOF = True Then
                GoTo EndProc
            End If
            Do While oRsI.EOF = False
                X = X + 1
                mItemName = oRsI("ItemName") & ""
                mPriceCap = oRsI("PriceCap") & ""
                mSC = ValFS(oRsI("Qty") & "")
                mPrice = ValFS(oRsI("Amt") & "")
                mUnitPrice = ValFS(oRsI("Price") & "")
                mItemRemark = oRsI("Remark") & ""
                mItemType = oRsI("ItemType") & ""
                ' A separator row draws a short rule ending at x = mPW - 400, then skips counting
                ' and totals by jumping to NextPH, which still advances the recordset.
                If mItemName = "------" Then
                    .CurrentY = .CurrentY + 100
                    .DrawLine(.MarginLeft, .CurrentY, mPW - 400, .CurrentY)
                    .CurrentY = .CurrentY + 200
                    GoTo NextPH
                End If
                ' Lines with a negative unit price are printed and added to mAmt but not counted
                ' in mLine.
                If mUnitPrice >= 0 Then mLine = mLine + 1

                ' S1/SN always add their quantity; S2/SX get a " -" prefix and add only at
                ' non-negative price; A1/AN and T1/TN are wrapped in parentheses and never add;
                ' other types add at non-negative price. Example: S1 qty 3 plus A1 qty 1 gives
                ' mSales 3.
                Select Case mItemType
                    Case "S1", "SN"
                        mSales = mSales + mSC
                    Case "S2", "SX"
                        mItemName = " -" & mItemName
                        If mUnitPrice >= 0 Then mSales = mSales + mSC
                    Case "A1", "AN"
                        mItemName = " (" & mItemName & ")"
                    Case "T1", "TN"
                        mItemName = " (" & mItemName & ")"
                    Case Else
                        If mUnitPrice >= 0 Then mSales = mSales + mSC
                End Select

                ' DS items, or any item whose remark contains "@", add their quantity to mFirst
                ' whatever their type.
                If mItemType = "DS" Then
                    mFirst = mFirst + mSC
                Else
                    If InStr(1, mItemRemark, "@") > 0 Then
                        mFirst = mFirst + mSC
                    End If
                End If

                mMsg = ""

                If mPriceCap = "" Then
                    mMsg = mMsg & mItemName & "#"
                Else
                    mMsg = mMsg & mItemName & "-" & mPriceCap & "#"
                End If

                ' Example row: name Tea, PriceCap L, Qty 2, Amt 60 gives "Tea-L#2#60;".
                mMsg = mMsg & mSC & "#"
                mMsg = mMsg & mPrice & ";"
                .AddTable(mFT, "", mMsg)

                If Trim(mItemRemark) <> "" Then
                    ' The item remark prints as its own single-column row 2800 wide, under the
                    ' item it belongs to.
                    .AddTable("<2800;", "", " -> " & mItemRemark & ";")
                End If

                mAmt = mAmt + mPrice
NextPH:
                ' Both the normal path and the separator path reach this MoveNext; without it the
                ' loop would never end.
                oRsI.MoveNext()
            Loop
            .CurrentY = .CurrentY + 50
            .DrawLine(.MarginLeft, .CurrentY, .MarginLeft + mPW, .CurrentY)
            .CurrentY = .CurrentY + 50
            .TableBorder = 0
            .TextAlign = 6
            .FontSize = 12
            .FontBold = False
            ' The second figure is mSales - mFirst. An A1 item with qty 2 and remark "@x" adds 2
            ' to mFirst but nothing to mSales, so it can show -2.
            If mFirst > 0 Then .Paragraph = _T(" <大吸管:", "") & mFirst & " , " & _T("小吸管:", "") & mSales - mFirst & ">"
            .Paragraph = _T(" <共", "") & mLine & _T("項,合計", "") & FormatFS(mAmt, gAmtFmt) & _T("元", "") & _T("> 數量：", "") & mSales
            .CurrentY = .CurrentY + 150
            .FontSize = 12
            .Paragraph = "客戶：" & mCustName
            .Paragraph = "手機：" & mTel
            .Paragraph = "備註：" & mRemark
            If mShipAddr <> "" Then
                .Paragraph = "地址：" & mShipAddr
            End If
            .EndDoc()
            ' Clearing the flag keeps EndProc from killing a finished document.
            mDocOpen = False
        End With

        Print_PH = True

EndProc:
        ' Resume Next keeps a KillDoc failure from re-entering ShowError in a loop.
        On Error Resume Next
        If mDocOpen Then vsp.KillDoc()
        Exit Function
ShowError:
        ErrorProc("Print_PH")
        GoTo EndProc
        Resume Next
    End Function

    ''' <summary>
    ''' Returns an Object that holds a Boolean: False until the document has been ended and printed.
    ''' </summary>
    Public Function Print_PO(ByVal psOrderNo As String, _
                             Optional ByVal psType As String = "", _
                             Optional ByVal psPrinter As String = "") As Object
        On Error GoTo ShowError

        Dim X As Integer
        Dim oRSh As FitsRS
        Dim oRSi As FitsRS
        Dim sTitle As String
        Dim sRemark As String
        Dim sResult As String
        Dim sBuf As String
        Dim sPayType As String
        Dim sPrinter As String
        Dim sFieldsFmt As String
        Dim sHead As String
        Dim sBodyNo As String
        Dim sType, sItemName, sFirst As String
        Dim aryRemark As Object
        Dim sHead1, sHead2 As String
        Dim Sinvt As String = ""
        Dim sInvTel As String = ""
        Dim BHQ0601Remark As String = ""
        Dim sMsg1 As String

        Print_PO = False
        sMsg1 = ""

        ' Parameters that cannot be read become empty; the store line then falls back to
        ' bmBK3.gStoreID, and a non-empty BHQ0601Remark becomes a bracketed footer.
        If bmADODB.GetParamValue("InvHead2", Sinvt, Nothing) = False Then
            Sinvt = ""
        End If
        If bmADODB.GetParamValue("InvHead3", sInvTel, Nothing) = False Then
            sInvTel = ""
        End If
        If Sinvt = "" Then
            Sinvt = bmBK3.gStoreID
        End If
        If bmADODB.GetParamValue("BHQ0601Remark", BHQ0601Remark, Nothing) = False Then
            BHQ0601Remark = ""

        End If
        If BHQ0601Remark <> "" Then
            sMsg1 = BHQ0601Remark
        End If

        sHead1 = ""
        sHead2 = ""

        ' An empty psPrinter uses the CPrinter registry setting; an uninstalled printer leaves the
        ' current vsp device unchanged without logging.
        If psPrinter = "" Then
            sPrinter = GetSetting("AP7", "KP", "CPrinter", "")
        Else
            sPrinter = psPrinter
        End If

        If IsPrinterInstalled(sPrinter) Then
            vsp.Device = sPrinter
        End If

        sResult = ""
        vSQL = "Select * From PO_H "
        vSQL = vSQL & " Where orderno = " & QuotStr(psOrderNo, False)
        oRSh = goFC.Execute(vSQL, 0)
        ' No header row logs the message and returns False before any document is started.
        If oRSh.EOF Then
            sResult = _T("查不到訂單資料:" & psOrderNo, "")
            WriteAPLog(App.EXEName, _
                       "Print_PO", sResult)
            GoTo EndProc
        End If

        With vsp
            .TableSep = "|;"
            .Orientation = 0
            .StartDoc()
            '標題
            .TextAlign = 7
            .FontSize = 16
            .FontBold = True
            .Paragraph = gCustName
            ' A psType equal to the localized shipping label becomes the title; any other value,
            ' even empty, gets the order title with psType printed as the line below it.
            If psType = _T("出貨單", "") Then
                sTitle = _T("出貨單", "")
                .Paragraph = sTitle
                .FontBold = False
                .TextAlign = 6
                .FontSize = 12
            Else
                sTitle = _T("客戶訂單", "")
                .Paragraph = sTitle
                .FontBold = False
                .TextAlign = 6
                .FontSize = 12
                .Paragraph = psType
            End If
            .FontBold = True
            '表頭
            .MarginLeft = 350
            .LineSpacing = 110
            .SpaceBefore = 60
            .FontSize = 11
            .FontBold = False
            .TextAlign = 6
            If Sinvt <> "" Then
                .Paragraph = Sinvt
            End If
            If sInvTel <> "" Then
                sTitle = _T("電話:", "") & sInvTel
                .Paragraph = sTitle
            End If

            .CurrentY = .CurrentY + 200
            sTitle = _T("訂單編號:", "") & oRSh("OrderNo") & ""
            .Paragraph = sTitle
            sTitle = _T("訂貨日期:", "") & oRSh("OrderDate") & ""
            .Paragraph = sTitle
            sTitle = _T("交貨日期:", "") & oRSh("ShipDate") & ""
            .Paragraph = sTitle
            sTitle = "交貨時間:" & oRSh("ShipTime") & ""
            .Paragraph = sTitle
            sTitle = _T("取貨方式:", "") & oRSh("ShipTerm") & ""
            .Paragraph = sTitle
            .CurrentY = .CurrentY + 150
            sTitle = _T("客戶姓名:", "") & oRSh("CustName") & ""
            .Paragraph = sTitle
            sRemark = oRSh("Tel1") & ""
            ' Phone, consignee, address, payment and invoice lines are printed only when their
            ' field is non-empty; order number, dates, time, terms and name always print.
            If sRemark <> "" Then
                sTitle = _T("電話: ", "") & sRemark
                .Paragraph = sTitle
            End If
            sRemark = oRSh("Tel2") & ""
            If sRemark <> "" Then
                sTitle = _T("手機: ", "") & sRemark
                .Paragraph = sTitle
            End If

            .CurrentY = .CurrentY + 150
            sRemark = oRSh("ShipCustName") & ""
            If sRemark <> "" Then
                sTitle = _T("收貨人:", "") & sRemark
                .Paragraph = sTitle
            End If
            sRemark = oRSh("ShipAddr") & ""
            If sRemark <> "" Then
                sTitle = _T("收貨地址:", "") & sRemark
                .Paragraph = sTitle
            End If
            sRemark = oRSh("ShipTel1") & ""
            If sRemark <> "" Then
                sTitle = _T("收貨人電話: ", "") & sRemark
                .Paragraph = sTitle
            End If
            sRemark = oRSh("ShipTel2") & ""
            If sRemark <> "" Then
                sTitle = _T("收貨人手機: ", "") & sRemark
                .Paragraph = sTitle
            End If
            sRemark = oRSh("PayType") & ""
            If sRemark <> "" Then
                sTitle = _T("付款別: ", "") & sRemark
                .Paragraph = sTitle
            End If
            sRemark = oRSh("InvType") & ""
            If sRemark <> "" Then
                sTitle = _T("發票別:", "") & sRemark
                .Paragraph = sTitle
            End If
            .CurrentY = .CurrentY + 150
            ' Deposit and total are formatted with gAmtFmt; a null field reaches FormatFS as an
            ' empty string.
            sTitle = _T("訂金:", "") & FormatFS(oRSh("PayedAmt") & "", gAmtFmt)
            .Paragraph = sTitle
            sTitle = _T("金額:", "") & FormatFS(oRSh("Amt") & "", gAmtFmt)
            .Paragraph = sTitle
            sTitle = _T("備註:", "") & oRSh("Remark") & ""
            .Paragraph = sTitle

            '明細
            .MarginLeft = 300
            .FontSize = 10
            .TableBorder = 7
            sFieldsFmt = "<1500|>700|^650|<800;"
            sHead = _T("品名|單價|數量|備註;", "")
            .CurrentY = .CurrentY + 200
            sTitle = ""
            .TextAlign = 7
            .TableSep = "|;"
            ' The header row is printed with a yellow background; each item row then uses the same
            ' four-column format.
            .AddTable(sFieldsFmt, "", sHead, "", Color.Yellow, False)
            vSQL = "Select * From PO_I Where orderno = " & _
                   QuotStr(psOrderNo, False)
            vSQL = vSQL & " Order By ListNo "
            oRSi = goFC.Execute(vSQL, 0)
            ' An order with no item rows still prints, with only the table header.
            Do While oRSi.EOF = False
                sBuf = ""
                sPayType = oRSi("ItemName") & ""
                sRemark = oRSi("Remark") & ""
                sType = oRSi("PriceCap") & ""
                ' A PriceCap is appended with "-", as in Print_PH, so item names read the same on
                ' both documents.
                If sType <> "" Then
                    sItemName = sPayType & "-" & sType
                Else
                    sItemName = sPayType
                End If
                sBodyNo = sRemark
                If sRemark <> "" Then
                    aryRemark = Split(sRemark, "/")
                    sRemark = ""
                    For X = LBound(aryRemark) To UBound(aryRemark)
                        sType = aryRemark(X)
                        If sType = "" Then GoTo NextLine
                        sFirst = UCase(Mid(sType, 1, 1))
                        If sFirst >= "A" And sFirst <= "Z" Then
                            sBuf = sBuf & "/" & sType
                        Else
                            sRemark = sRemark & "/" & sType
                        End If
NextLine:
                    Next
                    If sRemark <> "" Then
                        sRemark = Mid(sRemark, 2)
                    End If
                    If sBuf <> "" Then
                        sBuf = Mid(sBuf, 2)
                    End If
                End If

                sTitle = ""
                sTitle = sTitle & sItemName & "|"
                sTitle = sTitle & oRSi("Price") & "|"
                sTitle = sTitle & oRSi("Qty") & "|"
                ' The fourth column shows the item remark exactly as read, kept in sBodyNo before
                ' the split below.
                sTitle = sTitle & sBodyNo & ";"
                .AddTable(sFieldsFmt, sHead, sTitle, "", "", True)
                oRSi.MoveNext()
            Loop
            ' The footer is drawn only when BHQ0601Remark was configured.
            If sMsg1 <> "" Then
                .FontSize = 12
                .Paragraph = "[" & sMsg1 & "]"
            End If
            .EndDoc()
            ' EndDoc closes the layout and PrintDoc sends it to the selected device.
            .PrintDoc()
        End With

        Print_PO = True
EndProc:
        On Error Resume Next
        Exit Function
ShowError:
        ErrorProc("Print_PO")
        GoTo EndProc
        Resume Next
    End Function
End Class
