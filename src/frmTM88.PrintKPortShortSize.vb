' Prints one kitchen-port slip from the current row of a recordset, and also reads payment-type
' labels and stored-value card transactions. PrintKPortShortSize works in a fixed order. It reads
' the row, and may look up MENUITEM for a remark or item code. It then lays out a header and the
' item line through vsp, and advances the shared recordset to collect the add-on rows that follow,
' stamping them in ORDERI. PrintKPortRed forces the form-level red flag around that call and
' restores it afterwards. getMainPayType and GetTxnLog_VCard each run one query and return values
' through ByRef arguments. Option Compare Text makes string tests such as "Y" flags and item-type
' cases case-insensitive.
Option Compare Text

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    'KPort loglevel

    '--------------------------------------------------------------------
    '   $PROC: PrintKPortShortSize
    '	$DESC: Print 短 KPort Item Line
    ' Called:
    '       PrintKPortTable
    '		PrintTakeoutSlip
    '		PrintTPortSlip
    '--------------------------------------------------------------------
    Public Function PrintKPortShortSize(ByRef pRST As FitsRS, ByVal pvPrintSNo As String, ByVal pvSplitCount As Integer, ByVal pvCustTotal As Integer, ByVal pvKPName As String) As Object
        ' Any error jumps to Err_Rtn, which logs it and resumes at the next statement. A failed
        ' query or print step therefore does not stop the slip, and the later True assignments are
        ' still reached.
        On Error GoTo Err_Rtn
        Dim vFileNme As String
        Dim vRST As FitsRS '--- CAL014
        Dim vHead As String
        Dim vRNo As Object
        Dim vItemTypeSub As Object
        Dim vRemark As Object
        Dim vMenuRemark As Object
        Dim vItemType As Object
        Dim vOrderUserID, vQty As Object
        Dim vItemName As Object
        Dim vDisplayTblName As Object
        Dim vPriceCap As Object
        Dim vPriceTail As Object
        Dim vAmount As Object
        Dim vTail As Object
        Dim vDiscRate As Object
        Dim vListNo As Object
        Dim vRefKPType As Object
        Dim vOrderPID As Object
        Dim K As Object
        Dim vAdd As Object

        Dim vPrintNoSeqNo As Object

        Dim vOrderTime As Object
        Dim vDelMark As Object
        Dim vPrice As Object
        Dim vTypeNo As Object
        PrintKPortShortSize = False

        ' Every field is read before pRST is moved. pRST is ByRef and the add-on scan below
        ' advances it, so the caller's cursor ends on the last row this slip used. Appending ""
        ' turns Null fields into strings before ValFS.
        vRNo = pRST("RNo")
        vOrderPID = pRST("OrderPID") & ""
        vDisplayTblName = pRST("TblName") & ""
        vOrderTime = pRST("OrderTime") & ""
        vListNo = pRST("ListNo")
        vItemName = pRST("ItemName")
        vItemType = pRST("ItemType")
        vQty = bmBase.ValFS(pRST("Qty") & "")
        vPriceCap = pRST("PriceCap")
        vRemark = pRST("Remark")
        vAmount = bmBase.ValFS(pRST("Amt") & "")
        vTypeNo = pRST("TypeNo")
        vDelMark = pRST("DelMark") & ""
        vPrice = bmBase.ValFS(pRST("Price") & "")
        vRefKPType = pRST("RefKPType") & ""
        '---VER1.00 印快上的外帶時, 改以出外帶單同格式印
        If vRefKPType = "TK" And gvCustApp = "TK" Then
            PrintKPortTKSlip(pRST, pvPrintSNo, pvSplitCount, pvCustTotal, pvKPName)
            PrintKPortShortSize = True
            Exit Function
        End If
        ' When the name already ends with ")", either of these two price caps is dropped, so it is
        ' neither appended to the name nor printed as a tail.
        If bmBase.RightFS(vItemName, 1) = ")" Then
            Select Case vPriceCap
                Case bmBase._T("例", ""), bmBase._T("小", "")
                    vPriceCap = ""
            End Select
        End If
        vOrderUserID = pRST("OrderUserID") & ""
        vMenuRemark = ""
        If mvKPPrintMenuRemark = "Y" Then
            ' Items of type S2/SX/S3 are matched by name only, taking the first match by TypeNo.
            ' Other types must also match TypeNo. Only the Remark of the first row found is kept.
            Select Case vItemType
                Case "S2", "SX", "S3"
                    vSQL = "Select * FROM MENUITEM"
                    vSQL = vSQL & " WHERE ItemName = " & bmBase.QuotStr(vItemName, False)
                    vSQL = vSQL & "  Order By TypeNo "
                    vRST = goFC.Execute(vSQL, 0)
                    If vRST.EOF = False Then
                        vMenuRemark = vRST("Remark") & ""
                    End If
                Case Else
                    vSQL = "Select * FROM MENUITEM"
                    vSQL = vSQL & " WHERE TypeNo = " & vTypeNo
                    vSQL = vSQL & "   AND ItemName = " & bmBase.QuotStr(vItemName, False)
                    vRST = goFC.Execute(vSQL, 0)
                    If vRST.EOF = False Then
                        vMenuRemark = vRST("Remark") & ""
                    End If
            End Select
        End If
        '---always print ItemCode
        If gvKPPrintItemCode = "Y" Then
            vSQL = "Select * FROM MENUITEM"
            vSQL = vSQL & " WHERE TypeNo = " & vTypeNo
            vSQL = vSQL & "   AND ItemName = " & bmBase.QuotStr(vItemName, False)

            vRST = goFC.Execute(vSQL, 0)
            Dim vItemCode As String = ""
            If vRST.EOF = False Then
                vItemCode = vRST("ItemCode") & ""
                If vItemCode <> "" Then
                    vItemName = vItemCode
                End If
            End If
        End If

        With vsp
            .Preview = False
            ' This name identifies the print job by device, department, table and slip number. It
            ' is written to the device's log file at the end when log mode is on.
            .DocName = bmBase._T("[出單機_", "") & vsp.Device & "]" & bmBase._T("[部門_", "") & pvKPName & "]" & bmBase._T("[桌次_", "") & vOrderPID & "]" & bmBase._T(" 菜條號: ", "") & pvPrintSNo
            .StartDoc()
            vsp.SpaceBefore = 30 'KPort
            vsp.LineSpacing = 110
            ' In red mode a paragraph is emitted in the red printer font first, then Arial is
            ' restored. Otherwise the slip starts at mvSlipTopMargin instead.
            If mvChkPrintKPItemRED = "Y" Then
                .TextAlign = 0
                .FontBold = False
                .FontName = "8 cpi (RED)"
                .FontSize = 7
                .Paragraph = "<RED>"
                .FontName = "Arial"
                .FontSize = 16
                .CurrentX = 0
            Else
                .FontName = "Arial"
                .TextAlign = 0
                .FontBold = False
                .FontSize = 16
                .CurrentX = 0
                .CurrentY = mvSlipTopMargin 'for A5
            End If

            ' The header shows the table name when gvHideTimeMark is Y or P, or when
            ' msPrintNoSeqNo is Y. Otherwise it shows the order PID.
            Select Case gvHideTimeMark
                Case "Y", "P"
                    vPrintNoSeqNo = vDisplayTblName
                Case Else
                    If msPrintNoSeqNo = "Y" Then
                        vPrintNoSeqNo = vDisplayTblName
                    Else
                        vPrintNoSeqNo = vOrderPID
                    End If
            End Select
            ' Example: department "HOT", slip "A12", split 2, table "T5" gives "HOT-A12-2  T5".
            ' Unsplit, it gives "HOT-A12", then the table prefix and "T5", joined by single
            ' spaces.
            If pvSplitCount > 0 Then
                vFileNme = pvKPName & "-" & pvPrintSNo & "-" & CStr(pvSplitCount) & "  " & vPrintNoSeqNo
            Else
                vFileNme = pvKPName & "-" & pvPrintSNo & " " & mvTblPreFix & " " & vPrintNoSeqNo
            End If
            K = vFileNme
            .CtlText = K
            .FontBold = False
            .TextAlign = 6
            .CurrentX = 0
            .CurrentY = .CurrentY + 420

            ' A quantity of zero or less switches a non-red slip to the red font for the rest of
            ' the slip. In red mode the red paragraph was already sent above.
            If vQty <= 0 Then
                If mvChkPrintKPItemRED <> "Y" Then
                    .FontName = "8 cpi (RED)" '--- for CTG2 can not use "MingLiu"
                End If
            End If
            ' For SVCSE the order time is printed and, except for K3 rows, a second time 15
            ' minutes later. For example, 12:00:00 gives 12:15:00.
            If gvCustApp = "SVCSE" Then
                .FontSize = 12
                .Paragraph = bmBase._T("點單時間: ", "") & vOrderTime
                Select Case pRST("RefKPType") & ""
                    Case "K3"
                    Case Else
                        .Paragraph = bmBase._T("出單時間: ", "") & bmBase.FormatFS(DateAdd("n", 15, vOrderTime), "HH:mm:ss")
                End Select

            Else
                ' With item time on, only the first five characters of the order time are shown
                ' ("12:34:56" becomes "12:34"), and the customer count only when above zero.
                ' Otherwise the user ID is padded to 20 characters and followed by the current
                ' time.
                If mvChkKPortItemTime = "Y" Then
                    .FontSize = 14
                    vAdd = bmBase._T("點單: ", "") & bmBase.LeftFS(vOrderTime, 5)
                    If bmBase.ValFS(pvCustTotal) > 0 Then
                        vAdd = vAdd & "           客數: " & pvCustTotal
                    End If
                    .CtlText = vAdd & vbCrLf
                Else
                    .FontSize = 9
                    vAdd = bmBase._T(" 點單: ", "") & vOrderUserID
                    vAdd = bmBase.FixLenLeft(vAdd, 20)
                    vAdd = vAdd & bmBase._T("印單時間:", "") & bmBase.FormatFS(Now, "HH:mm:ss")
                    .CtlText = vAdd & vbCrLf
                End If

            End If
            'Header Rem
            If mvChkPrintKPremark = "Y" Then
                If mvHRemark <> "" Then
                    .FontSize = 10
                    .CurrentY = .CurrentY + 30
                    vAdd = "   [" & mvHRemark & "]"
                    .Paragraph = vAdd
                End If
            End If
            If mvChkPrintKPItemRED = "Y" Then
                ' Red mode prints a blank small line for positive quantities and then moves
                ' CurrentY back 200, so little vertical space is spent on it.
                If vQty > 0 Then
                    .FontName = "8 cpi"
                    .FontSize = 8
                    .CtlText = " " & vbCrLf
                    .CurrentY = .CurrentY - 200
                    .FontName = "Arial"
                End If
            End If
            .CurrentY = .CurrentY + 20
            If vRemark <> "" Then
                vRemark = " <" & vRemark & ">"
            End If
            .FontBold = True
            .FontSize = mvKPItemFontSize
            .TextAlign = 6
            ' Column layout for the item row. The price-cap tail variant below gives the second
            ' column more room.
            vTail = "<2800|^850;"
            .TableBorder = 3
            .SpaceBefore = 30 'KPort
            .LineSpacing = 110
            vPriceTail = ""
            ' The price cap either follows the quantity in the second column, or is joined to the
            ' name with "-". For example, "Rice" with cap "L" becomes "Rice-L".
            If mvKPPriceCapTail = "Y" Then
                vTail = "<2750|^900;"
                If vPriceCap <> "" Then
                    vPriceTail = vPriceCap
                End If
            Else
                If vPriceCap <> "" Then
                    vItemName = vItemName & "-" & vPriceCap
                End If
            End If
            ' The price is shown in brackets for the market-price cap or when gvKPPrintPrice is Y,
            ' e.g. "Fish(380)".
            If vPriceCap = bmBase._T("時價", "") Or gvKPPrintPrice = "Y" Then '30-NOV-06 '--- VER3.00 for 打印出單不顯示時價
                vItemName = vItemName & "(" & vPrice & ")"
            End If

            vItemName = vItemName & vMenuRemark & ""

            ' A zero amount with DelMark F (either case, through UCase) gets the "[招待]" suffix.
            If vAmount = 0 And UCase(vDelMark) = "F" Then '-- 13 May 2002
                vItemName = vItemName & bmBase._T("[招待]", "")
            End If

            ' A negative quantity prints the "[退]" prefix and label with the signed quantity. Zero
            ' prints the "[快]" text instead of a quantity. A positive quantity prints Qty, or 1
            ' whenever the slip is split.
            Select Case vQty
                Case Is < 0
                    vFileNme = bmBase._T("[退]", "") & vItemName & " " & vRemark & " " & CStr(vQty) & vPriceTail & bmBase._T("|[退];", "")
                    .AddTable(vTail, "", vFileNme)
                Case 0
                    vFileNme = bmBase._T("[快]", "") & vItemName & vRemark & bmBase._T("|快上;", "")
                    .AddTable(vTail, "", vFileNme)
                Case Is > 0
                    If pvSplitCount > 0 Then
                        vFileNme = vItemName & vRemark & "|" & "1" & vPriceTail & ";"
                        .AddTable(vTail, "", vFileNme)
                    Else
                        vFileNme = vItemName & vRemark & "|" & vQty & vPriceTail & ";"
                        .AddTable(vTail, "", vFileNme)
                    End If
            End Select

            ' Only a main item collects add-ons, and an add-on row printed on its own does not
            ' scan. The loop consumes consecutive A1/T1/AN/TN rows. At the first other row it
            ' steps back, so that row is left for the caller. At EOF it moves to the last row.
            Select Case vItemType
                Case "A1", "T1", "AN", "TN"
                Case Else
                    vOrderPID = ""
                    Do While pRST.EOF = False
                        pRST.MoveNext()
                        If pRST.EOF = True Then
                            pRST.MoveLast()
                            Exit Do
                        End If
                        vItemTypeSub = pRST("ItemType") & ""
                        Select Case vItemTypeSub
                            Case "A1", "T1", "AN", "TN"
                                vRNo = bmBase.ValFS(pRST("RNo") & "")
                                vQty = bmBase.ValFS(pRST("Qty") & "")
                                vRemark = pRST("Remark") & ""
                                If vRemark <> "" Then
                                    vRemark = "-" & vRemark
                                End If

                                ' In line mode each add-on goes on its own line with "*qty" only
                                ' above 1, e.g. "Egg*2 -spicy". Otherwise add-ons are joined with
                                ' a leading "/", e.g. "/Egg*2-spicy/Bacon".
                                If mvKPSlipA1Line = "Y" Then
                                    If vQty > 1 Then
                                        vQty = "*" & vQty
                                    Else
                                        vQty = ""
                                    End If
                                    If vOrderPID = "" Then
                                        vOrderPID = pRST("ItemName") & vQty & " " & vRemark
                                    Else
                                        vOrderPID = vOrderPID & vbCrLf & pRST("ItemName") & vQty & " " & vRemark
                                    End If
                                Else
                                    If vQty > 1 Then
                                        vOrderPID = vOrderPID & "/" & pRST("ItemName") & "*" & vQty & vRemark
                                    Else
                                        vOrderPID = vOrderPID & "/" & pRST("ItemName") & vRemark
                                    End If
                                End If
                                ' Each consumed add-on row is stamped with this slip number in
                                ' KSMark by RNo. Slip numbers starting with the "補" label skip the
                                ' stamp.
                                If bmBase.LeftFS(pvPrintSNo, 1) <> bmBase._T("補", "") Then
                                    vSQL = "UPDATE ORDERI" _
                                         & " SET KSMark = " & bmBase.QuotStr(pvPrintSNo, False) _
                                         & " WHERE RNo = " & bmBase.ValFS(vRNo)
                                    goFC.Execute(vSQL, vRecAffected)
                                End If
                            Case Else
                                pRST.MovePrevious()
                                Exit Do
                        End Select
                    Loop
                    ' All collected add-ons print as one table row below the item, in a narrow
                    ' first column and a wide second one.
                    If vOrderPID <> "" Then
                        .AddTable("150|3500;", "", "|" & vOrderPID & ";")
                    End If
            End Select
        End With

        vsp.FontName = "Arial"
        vsp.FontBold = False

        ' The slip is padded to at least mvKPSlipMinLen before the footer.
        If vsp.CurrentY <= mvKPSlipMinLen Then
            vsp.CurrentY = mvKPSlipMinLen
        End If
        ' The footer shows whichever of user and customer count the header did not. The item-time
        ' header shows the count, so this footer shows the user, and the other way round.
        If mvChkKPortItemTime = "Y" Then
            vsp.FontSize = 10
            vAdd = " (" & gOPDate & bmBase._T(")  [人員: ", "") & vOrderUserID & "]"
            vsp.CtlText = vAdd

        Else
            vsp.FontSize = 10
            vAdd = " (" & gOPDate & bmBase._T(")  [客數: ", "") & CStr(pvCustTotal) & "]"
            vsp.CtlText = vAdd

        End If
        If mvKPAddTblName = "Y" Then
            vsp.FontSize = mvKPItemFontSize + 2
            vsp.FontBold = True
            vsp.Paragraph = ""
            vsp.CurrentY = vsp.CurrentY + 300
            vAdd = bmBase._T("   桌: ", "") & vDisplayTblName
            vsp.Paragraph = vAdd
        End If

        With vsp
            ' The "control" font text is sent only while mvBELL_FLAG is False. Setting the flag
            ' stops later slips from sending it again until something clears it.
            If mvBELL_FLAG = False Then
                .FontName = "control"
                .CtlText = "C"
                bmBase.DoEvents()
                mvBELL_FLAG = True
            End If
            .EndDoc()
            If mvLogMode = "Y" Then
                vFileNme = vsp.DocName
                Call bmBase.WriteLog(vFileNme, vsp.Device & ".log")
            End If
            ' Resetting DocName keeps the slip's job name from carrying over to the next document.
            .DocName = App.EXEName
        End With
        PrintKPortShortSize = True
        On Error Resume Next
        Exit Function

' The error is logged under this procedure's name. Resume Next continues after the failing
' statement, so the slip still tries to finish and end the document.
Err_Rtn:
        Call bmBase.ErrorSave("PrintKPortShortSize", "")
        Resume Next
    End Function

    '--------------------------------------------------------------------
    '   $PROC: PrintKPortRed
    '	$DESC: Print 紅色 KPort Item Line (退菜/快上/外帶/RED 部門)
    ' The slip of PrintKPortShortSize in its red mode (mvChkPrintKPItemRED = "Y", which also
    ' colours PrintKPortTKSlip); the form's own setting is put back afterwards.
    '--------------------------------------------------------------------
    Public Function PrintKPortRed(ByRef pRST As FitsRS, ByVal pvPrintSNo As String, ByVal pvSplitCount As Integer, ByVal pvCustTotal As Integer, ByVal pvKPName As String) As Object
        Dim vRedBak As String = mvChkPrintKPItemRED
        mvChkPrintKPItemRED = "Y"
        ' Finally restores the saved flag even if the call throws, so later slips on the form use
        ' its own setting.
        Try
            PrintKPortRed = PrintKPortShortSize(pRST, pvPrintSNo, pvSplitCount, pvCustTotal, pvKPName)
        Finally
            mvChkPrintKPItemRED = vRedBak
        End Try
    End Function

    '--------------------------------------------------------------------
    '   $PROC: getMainPayType
    '	$DESC: PayAmt1~4 的付款名稱 (xxCODE CodeType PayType)
    ' The PayType codes other than the mixed code "X", in Code order, name the slots by position:
    ' the first labels PayAmt1, the second PayAmt2 and so on. A slot with no code keeps what the
    ' caller passed in.
    '--------------------------------------------------------------------
    Public Sub getMainPayType(ByRef pvPayName1 As String, ByRef pvPayName2 As String, ByRef pvPayName3 As String, ByRef pvPayName4 As String)
        On Error GoTo Err_Rtn
        Dim vSQL As String
        Dim vRST As FitsRS
        ' Seeding the array with the incoming values is what lets unused slots keep the caller's
        ' labels.
        Dim vName() As String = {pvPayName1, pvPayName2, pvPayName3, pvPayName4}
        Dim i As Integer

        vSQL = "Select Code, Dscp FROM xxCODE"
        ' upper() makes the CodeType match case-insensitive whatever case is stored.
        vSQL = vSQL & " WHERE upper(CodeType) = 'PAYTYPE'"
        vSQL = vSQL & "   AND Code <> 'X'"
        vSQL = vSQL & " Order By Code"
        vRST = goFC.Execute(vSQL, 0)
        i = 0
        ' At most four rows are read even if more codes exist. For example, three codes fill slots
        ' 1 to 3 and leave slot 4 unchanged.
        Do While vRST.EOF = False And i < 4
            vName(i) = vRST("Dscp") & ""
            i = i + 1
            vRST.MoveNext()
        Loop
        pvPayName1 = vName(0)
        pvPayName2 = vName(1)
        pvPayName3 = vName(2)
        pvPayName4 = vName(3)
Exit_Rtn:
        On Error Resume Next
        Exit Sub

Err_Rtn:
        Call bmBase.ErrorSave("getMainPayType", "")
        ' Resuming at Exit_Rtn skips the write-back, so after an error all four arguments keep
        ' their incoming values, even if some rows were already read.
        Resume Exit_Rtn
    End Sub

    '--------------------------------------------------------------------
    '   $PROC: GetTxnLog_VCard
    '	$DESC: 帳單的儲值卡交易 (TxnLog_VCard), by VIP number and check number
    ' The latest transaction of the card on the bill: TxnName (抵扣, 加值, 加點, 扣點, ...沖正),
    ' CardAmt the balance (or points) before it, Balance after it, TxnNo and Remark.
    ' False when the bill has no card transaction.
    '--------------------------------------------------------------------
    Public Function GetTxnLog_VCard(ByVal pvVIPNo As String, ByVal pvCheckNo As String, ByRef pvTxnName As String, ByRef pvCardAmt As Decimal, ByRef pvBalance As Decimal, ByRef pvTxnNo As String, ByRef pvRemark As String) As Boolean
        On Error GoTo Err_Rtn
        Dim vRST As FitsRS
        GetTxnLog_VCard = False

        ' Parameter placeholders pass the VIP and check numbers. The newest FileDate comes first
        ' and ties go to the higher TxnNo, so only the latest transaction is read.
        vRST = New FitsRS(CmdExecute(gCnt, "Select * FROM TxnLog_VCard WHERE VIPNo = ? AND CheckNo = ? Order By FileDate Desc, TxnNo Desc", pvVIPNo, pvCheckNo), "", False)
        ' With no row the function returns False and leaves every ByRef argument as passed in.
        If vRST.EOF Then GoTo Exit_Rtn

        pvTxnName = vRST("TxnName") & ""
        pvCardAmt = bmBase.ValFS(vRST("CardAmt") & "")
        pvBalance = bmBase.ValFS(vRST("Balance") & "")
        pvTxnNo = vRST("TxnNo") & ""
        pvRemark = vRST("Remark") & ""
        GetTxnLog_VCard = True
Exit_Rtn:
        On Error Resume Next
        Exit Function

Err_Rtn:
        Call bmBase.ErrorSave("GetTxnLog_VCard", "")
        ' An error logs and exits. The result stays False unless the failure came after it was set
        ' to True.
        Resume Exit_Rtn
    End Function

End Class
