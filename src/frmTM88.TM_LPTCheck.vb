Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports C1.Win.C1FlexGrid
Partial Public Class frmTM88
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Prints the bill for one check straight to a receipt printer port as ESC/POS byte strings. It
	''' reads the OCHECK header, the ORDERI item rows and optional INVOICE, CUST and ORDERH rows,
	''' then writes the header, item table, totals, payments and remarks, and feeds and cuts the
	''' paper. Returns True only when the final cut command is sent. A port that fails to open, a
	''' missing check or a runtime error returns False. Every path leaves through ExitProc, which
	''' closes the port.
	''' </summary>
	Function TM_LPTCheck(ByVal pvLPTport As Object, ByVal pvCheckNo As Object, Optional ByVal pvChangeMsg As Object = "", Optional ByVal pvRePrintFlag As Object = "") As Object
		On Error GoTo ErrProc
		Dim ILPT0 As IntPtr
		Dim rstI As FitsRS
		Dim rstS As FitsRS
		Dim rstC As FitsRS
		Dim PrintError As String
		TM_LPTCheck = False
		Dim vLineTotal As String = ""
		Dim PayTypeDscp As String
		Dim vAmt2 As Object
		Dim vBillTime As Object
		Dim vCardType As String
		Dim vCashAmt As Object
		Dim vAmt As Object
		Dim vCustNO As Object
		Dim vCheckDate As Object
		Dim vCustTotal As Object
		Dim vDeductAmt As Object
		Dim vAckLine As String = ""
		Dim vDiscount As Object
		Dim vCheckNoTime As Object
		Dim vCkAmt As Object
		Dim vTaxSerial0 As String
		Dim vHead1 As String
		Dim vHead2 As String
		Dim vTaxNo As String
		Dim vInvNo As String
		Dim vTotQty As Object
		Dim vCheckNoServType As Object
		Dim vItemName As Object
		Dim vRemarkI As Object
		Dim vItemType As Object
		Dim vMinus As Object
		Dim vOrderAmt As Object
		Dim vOrderPID As String = ""
		Dim vCashPayType As String
		Dim vMainPayType As String
		Dim vCreditCardPayType As String
		Dim vOtherPayType As String
		Dim vTotDeductAmt As Object
		Dim vPayAmt1 As Object
		Dim vPayAmt2 As Object
		Dim vPayAmt3 As Object
		Dim vPayAmt4 As Object
		Dim vPayType As Object
		Dim vTypePrice As Object
		Dim vTypeCap As Object
		Dim vCheckNoItem As Object
		Dim vQty As Object
		Dim vRefKPType As Object
		Dim vRemark As Object
		Dim vRePrintFlag As Object
		
		' The reprint flag is only appended to the check-number line further down. An empty
		' argument leaves nothing extra on that line.
		If pvRePrintFlag = "" Then
			vRePrintFlag = ""
		Else
			vRePrintFlag = pvRePrintFlag
		End If
		
		If mvPrintCheckENG = "Y" Then
		End If
		
		PrintError = ""
		ILPT0 = IntPtr.Zero
		' When the port cannot be opened, a message box names the port and the function returns
		' False before anything is sent.
		If Not PortOpen(pvLPTport, ILPT0, 9600, 0, 1000, 8) Then
			PrintError = _T("無法開啟通訊埠", "") & ":" & pvLPTport
			frmMsg.ShowMsg(PrintError, "", False)
			GoTo ExitProc
		End If
		
		' reset port
		vLineTotal = ESC & "@"
		' ESC @ re-initialises the printer. The half-second pause and DoEvents come before any
		' further command is sent, and ESC a 0 then sets left justification.
		PortPut(ILPT0, vLineTotal)
		Call Pause(0.5)
		Call DoEvents()
		
		vLineTotal = ESC & "a" & Chr(0)
		PortPut(ILPT0, vLineTotal)
		
		vSQL = "SELECT *"
		vSQL = vSQL & " From OCHECK"
		vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
		vSQL = vSQL & " ORDER BY CheckNo"
		Dim vService As Object
		Dim vServType As Object
		Dim vTax As Object
		Dim vTblName As String
		Dim vPickHM As String
		Dim vTakeOutNo As String
		Dim ivBalance As Integer
		Dim vTypeNo As Object
		Dim vVIPNo As Object
		Dim vPrice As Object
		Dim vReCheckAmt As Object
		rstC = goFC.Execute(vSQL)
		
		' A check number with no OCHECK row prints nothing and returns False.
		If rstC.EOF Then GoTo ExitProc
		
		vCheckDate = rstC("CheckDate") & ""
		vAmt = Val(rstC("CheckAmt") & "")
		vBillTime = rstC("BillTime") & ""
		vService = Val(rstC("Service") & "")
		vOrderAmt = Val(rstC("OrderAmt") & "")
		vTax = Val(rstC("Tax") & "")
		vDiscount = Val(rstC("Discount") & "")
		vDeductAmt = Val(rstC("DeductAmt") & "")
		mvServID = rstC("ServID") & ""
		mvUserID = rstC("UserID") & ""
		vRemark = rstC("Remark") & ""
		vCustTotal = rstC("CustTotal") & ""
		vCustNO = rstC("CustNO") & ""
		vCashAmt = Val(rstC("CashAmt") & "")
		vPayAmt1 = Val(rstC("PayAmt1") & "")
		vPayAmt2 = Val(rstC("PayAmt2") & "")
		vPayAmt3 = Val(rstC("PayAmt3") & "")
		vPayAmt4 = Val(rstC("PayAmt4") & "")
		vVIPNo = rstC("VIPNo") & ""
		ivBalance = 0
		
		' Builds two descriptions. PayTypeDscp is the plain code text used for the credit-card
		' test below. mvPayTypeDscp is the bracketed text shown after the check number. An empty
		' pay type gives "(現收)" when CheckAmt is positive, and "(結帳)" otherwise. A code that
		' GetCodeDscp cannot resolve gives "(複式)", which later also decides whether the SIGN line
		' is printed. A resolved code gets "+現金" when cash was also paid.
		vPayType = rstC("PayType") & ""
		PayTypeDscp = ""
		If vPayType = "" Then
			PayTypeDscp = _T("現收", "")
			If vAmt > 0 Then
				mvPayTypeDscp = "(" & _T("現收", "") & ")"
			Else
				mvPayTypeDscp = "(" & _T("結帳", "") & ")"
			End If
		Else
			If Not GetCodeDscp("PayType", vPayType, PayTypeDscp) Then
				mvPayTypeDscp = "(" & _T("複式", "") & ")"
			Else
				If vCashAmt > 0 Then
					mvPayTypeDscp = "(" & PayTypeDscp & "+" & _T("現金", "") & ")"
				Else
					mvPayTypeDscp = "(" & PayTypeDscp & ")"
				End If
			End If
		End If
		
		vInvNo = ""
		vCardType = ""
		' Invoice numbers are read only for a billed check, when BillTime is not empty, and only
		' when the invoice-number option is on. Undeleted rows are joined in InvNo order with "/".
		' For example, two rows A and B give "A/B", with their card types joined the same way.
		If (vBillTime <> "") And (msPrintCheckInvNo = "Y") Then
			vSQL = "Select * From INVOICE "
			vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
			vSQL = vSQL & "   AND DelMark = '' "
			vSQL = vSQL & " ORDER BY InvNo"
			rstI = goFC.Execute(vSQL)
			While Not rstI.EOF
				If vInvNo = "" Then
					vInvNo = rstI("InvNo") & ""
					vCardType = rstI("CardType") & ""
				Else
					vInvNo = vInvNo & "/" & rstI("InvNo") & ""
					vCardType = vCardType & "/" & rstI("CardType") & ""
				End If
				rstI.MoveNext()
			End While
		End If
		
		' With card-type input enabled, the joined card types are appended directly to the
		' credit-card description.
		If PayTypeDscp = _T("信用卡", "") Then
			If gvInputCardType = "Y" Then
				mvPayTypeDscp = mvPayTypeDscp & "" & vCardType
			End If
		End If
		
		vTblName = ""
		vPickHM = ""
		vTakeOutNo = ""
		
		' In sorted mode, identical items within a table and order are merged into one row with
		' summed Qty and Amt. Complimentary rows, where Price is not 0 and Amt is 0, are left out
		' here and printed later by their own grouped query. Because grouping drops the Remark
		' column, remarks are re-read per item further down.
		If msPrintCheckSort = "Y" Then
			vSQL = "SELECT i.OrderPID, i.TblName, i.TblSeq, i.TypeNo "
			vSQL = vSQL & "   , i.ItemType, i.ItemName "
			vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
			vSQL = vSQL & "   , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
			vSQL = vSQL & " FROM ORDERI i "
			vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
			vSQL = vSQL & "   AND Not (i.Price <> 0 AND i.Amt = 0 ) "
			vSQL = vSQL & " GROUP BY i.OrderPID, i.TblName, i.TblSeq "
			vSQL = vSQL & "   , i.TypeNo, i.ItemName"
			vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
			vSQL = vSQL & " ORDER BY i.OrderPID, i.TblName, i.TblSeq, i.TypeNo, i.ItemName  "
		Else
			vSQL = "SELECT *"
			vSQL = vSQL & " From ORDERI"
			vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
			vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
		End If
		rstI = goFC.Execute(vSQL)
		
		' The first item row supplies the order ID, table name and take-out number. Seeding
		' mvOrderPID with that ID keeps the first row from printing a merged-table marker. With no
		' item rows, the same fields come from the first ORDERH row of the check.
		If Not rstI.EOF Then
			vOrderPID = rstI("OrderPID") & ""
			vTblName = rstI("TblName") & ""
			vTakeOutNo = rstI("TblSeq") & ""
			mvOrderPID = vOrderPID
		Else
			vSQL = "SELECT *"
			vSQL = vSQL & " FROM ORDERH h "
			vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
			vSQL = vSQL & " order by OrderPID "
			rstS = goFC.Execute(vSQL)
			If Not rstS.EOF Then
				vOrderPID = rstS("OrderPID") & ""
				vTblName = rstS("TblName") & ""
				vTakeOutNo = rstS("TblSeq") & ""
			End If
		End If
		
		' The header block starts in enlarged print for both single-byte text (ESC !) and
		' double-byte text (FS !). ESC space sets the right-side character spacing. GS B 1 turns
		' on reverse printing for every customer app except "A1".
		vLineTotal = ESC & "!" & Chr(48)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = FS & "!" & Chr(12)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = ""
		PortPut(ILPT0, vLineTotal)
		vLineTotal = ESC & " " & Chr(1)
		PortPut(ILPT0, vLineTotal)
		If gvCustApp = "A1" Then
		Else
			vLineTotal = GS & "B" & Chr(1)
			PortPut(ILPT0, vLineTotal)
		End If
		
		' The take-out number line is printed only when the table name starts with one of the two
		' take-out texts.
		If mvPrintTakeOutNo = "Y" Then
			Select Case Mid(vTblName, 1, 2)
				Case _T("外帶", ""), _T("外賣", "")
					vLineTotal = "      " & _T("號碼", "") & ": " & vTakeOutNo & ""
					PortPut(ILPT0, vLineTotal & vbCrLf)
			End Select
		End If
		
		' With the store name enabled, the name is printed in the reverse, enlarged mode. The
		' printer then drops to normal print for a blank line and returns to enlarged print for
		' the table line. mvPrintCheckNoTblName "Y" suppresses the table line. msPrintNoSeqNo "Y"
		' prints the table name without "-" and the take-out number.
		If mvPrintCheckCustName = "Y" Then
			vLineTotal = "" & gCustName & ""
			PortPut(ILPT0, vLineTotal & vbCrLf)
			vLineTotal = GS & "B" & Chr(0)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = ESC & "!" & Chr(0)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = FS & "!" & Chr(0)
			PortPut(ILPT0, vLineTotal)
			PortPut(ILPT0, vbCrLf)
			vLineTotal = ESC & "!" & Chr(48)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = FS & "!" & Chr(12)
			PortPut(ILPT0, vLineTotal)
			If mvPrintCheckNoTblName = "Y" Then
			Else
				If msPrintNoSeqNo = "Y" Then
					vLineTotal = "     " & vTblName
					PortPut(ILPT0, vLineTotal & vbCrLf)
				Else
					vLineTotal = "     " & vTblName & "-" & vTakeOutNo
					PortPut(ILPT0, vLineTotal & vbCrLf)
				End If
			End If
		Else
			' Without the store name, the table line carries a "[帳單]" prefix instead. Reverse
			' printing is switched off in both branches before the normal-size section.
			If mvPrintCheckNoTblName = "Y" Then
			Else
				If msPrintNoSeqNo = "Y" Then
					vLineTotal = "[" & _T("帳單", "") & "] " & vTblName
				Else
					vLineTotal = "[" & _T("帳單", "") & "] " & vTblName & "-" & vTakeOutNo
				End If
				PortPut(ILPT0, vLineTotal & vbCrLf)
			End If
			vLineTotal = GS & "B" & Chr(0)
			PortPut(ILPT0, vLineTotal)
		End If
		
		'reset port
		vLineTotal = ESC & "!" & Chr(0)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = FS & "!" & Chr(0)
		PortPut(ILPT0, vLineTotal)
		PortPut(ILPT0, vbCrLf)
		' ESC 3 sets the line spacing in dots. 70 is used for the header and body lines, and 20 is
		' used around the divider lines.
		vLineTotal = ESC & "3" & Chr(70)
		PortPut(ILPT0, vLineTotal)
		
		vTaxSerial0 = ""
		vHead1 = ""
		vHead2 = ""
		vTaxNo = ""
		' InvHead0 is always printed, even when empty, as a blank line. The other heads are
		' printed only when they are non-empty. Each value is upper-cased only when GetParamValue
		' reports success. The tax number (InvHead3) is dropped when both InvHead1 and InvHead2
		' are empty.
		If msPrintCheckInvHead = "Y" Then
			If goFC.GetParamValue("InvHead0", vTaxSerial0) Then vTaxSerial0 = UCase(vTaxSerial0)
			If goFC.GetParamValue("InvHead1", vHead1) Then vHead1 = UCase(vHead1)
			If goFC.GetParamValue("InvHead2", vHead2) Then vHead2 = UCase(vHead2)
			If goFC.GetParamValue("InvHead3", vTaxNo) Then vTaxNo = UCase(vTaxNo)
			
			vLineTotal = "" & vTaxSerial0
			PortPut(ILPT0, vLineTotal & vbCrLf)
			If vHead1 <> "" Then
				vLineTotal = vHead1
				PortPut(ILPT0, vLineTotal & vbCrLf)
			End If
			If vHead2 <> "" Then
				vLineTotal = vHead2
				PortPut(ILPT0, vLineTotal & vbCrLf)
			End If
			If (vHead1 & vHead2) = "" Then vTaxNo = ""
			If vTaxNo <> "" Then
				vLineTotal = vTaxNo
				PortPut(ILPT0, vLineTotal & vbCrLf)
			End If
		End If
		
		' Builds the displayed check number. When character 7 is "-", character 8 is replaced by
		' "C". For example, "123456-78" becomes "123456-C8". Otherwise, the first 8 characters are
		' followed by "-C" and the last two characters, so "1234567890" becomes "12345678-C90".
		If (mvPrintCheckNoTime = "Y") Or (gvHideTimeMark = "P") Then
			If Mid(pvCheckNo, 7, 1) = "-" Then
				vCheckNoItem = Mid(pvCheckNo, 1, 7) & "C" & Mid(pvCheckNo, 9)
			Else
				vCheckNoItem = Mid(pvCheckNo, 1, 8) & "-C" & Mid(pvCheckNo, Len(pvCheckNo) - 1, 2)
			End If
		Else
			vCheckNoItem = pvCheckNo
		End If
		
		' This option replaces the number with the bill time as hhmm, followed by the last
		' character of the number built above. For "12345678-C90", that character is "0".
		If mvPrintCheckNoCheckNo = "Y" Then
			vCheckNoItem = Format(vBillTime, "hhmm") & Mid(vCheckNoItem, Len(vCheckNoItem), 1)
		End If
		
		' Hide mode "Y" or "C" omits the check-number line entirely. Otherwise, the payment
		' description is added only for billed checks, and the reprint flag is added when one was
		' given.
		If gvHideTimeMark = "Y" Or gvHideTimeMark = "C" Then
		Else
			If vBillTime = "" Then
				vLineTotal = _T("帳單號", "") & ": " & vCheckNoItem
			Else
				vLineTotal = _T("帳單號", "") & ": " & vCheckNoItem & " " & mvPayTypeDscp
			End If
			If vRePrintFlag <> "" Then
				vLineTotal = vLineTotal & " " & vRePrintFlag
			End If
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		
		' A customer number of 16 or more characters on a check with a pay type is masked to its
		' last four characters. For example, "1234567812345678" prints as "[XXXX-XXXX-XXXX-5678]".
		' Shorter numbers print in full.
		If vCustNO <> "" Then
			If (Len(vCustNO) >= 16) And (vPayType <> "") Then
				vLineTotal = "[XXXX-XXXX-XXXX-" & Mid(vCustNO, Len(vCustNO) - 3, 4) & "]"
				PortPut(ILPT0, vLineTotal & vbCrLf)
			Else
				vLineTotal = "[" & vCustNO & "]"
				PortPut(ILPT0, vLineTotal & vbCrLf)
			End If
		End If
		
		If gvInputServID = "Y" Then
			vLineTotal = _T("服務員", "") & ": " & FixLenLeft(mvServID, 6) & "      " & _T("收款", "") & ": " & FixLenLeft(mvUserID, 6)
		Else
			vLineTotal = _T("收銀員", "") & ": " & FixLenLeft(mvUserID, 6)
		End If
		PortPut(ILPT0, vLineTotal & vbCrLf)
		
		' When the time mark is hidden, the print-time line is dropped and only the customer count
		' is shown, if present. Otherwise, the operation date and the current HH:mm are printed,
		' with the count appended when present.
		If (mvHideTimeMark = "Y") Or (mvPrintCheckNoTime = "Y") Then
			If vCustTotal <> "" Then
				vLineTotal = _T("客數", "") & ":" & vCustTotal
				PortPut(ILPT0, vLineTotal & vbCrLf)
			End If
		Else
			If vCustTotal = "" Then
				vLineTotal = _T("印單時間", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
			Else
				vLineTotal = _T("印單時間", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm") & "   " & _T("客數", "") & ":" & vCustTotal
			End If
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		
		' The VIP line ends with a bare line feed. With the name option on, rstC is reused for the
		' CUST lookup. The point total is shown only when the VIP point rate is positive.
		' TBonusAmt is stored as the balance used by the stored-value lines below. Without this
		' lookup, the balance stays 0.
		If vVIPNo <> "" Then
			vLineTotal = _T("會員編號", "") & ": " & vVIPNo & vbLf
			If msPrintCheckVipName = "Y" Then
				vSQL = "select CustNo, CustName, TBonusAmt, TPoint "
				vSQL = vSQL & " From CUST "
				vSQL = vSQL & " Where CustNo = " & QuotStr(vVIPNo, False)
				rstC = goFC.Execute(vSQL)
				If Not rstC.EOF Then
					If Val(gdVIPPointRate) > 0 Then
						vLineTotal = _T("會員", "") & ": " & rstC("CustName") & "(" & vVIPNo & ")" & " " & _T("點數", "") & ":" & rstC("TPoint") & Chr(10)
					Else
						vLineTotal = _T("會員", "") & ": " & rstC("CustName") & "(" & vVIPNo & ")" & vbLf
					End If
					ivBalance = Val(rstC("TBonusAmt") & "")
				End If
			End If
			PortPut(ILPT0, vLineTotal)
		End If
		
		If (vBillTime <> "") And (msPrintCheckInvNo = "Y") Then
			vLineTotal = _T("發票號碼", "") & ": " & vInvNo
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		vLineTotal = ESC & "!" & Chr(0)
		PortPut(ILPT0, vLineTotal)
		' The item table header sits between two 39-dash rules printed with tight line spacing.
		' Row spacing then returns to 70.
		vLineTotal = ESC & "3" & Chr(20)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = "---------------------------------------"
		PortPut(ILPT0, vLineTotal & vbCrLf)
		vLineTotal = "     " & _T("品名", "") & " x " & _T("數量", "") & "                 " & _T("金額", "")
		PortPut(ILPT0, vLineTotal & vbCrLf)
		vLineTotal = "---------------------------------------"
		PortPut(ILPT0, vLineTotal & vbCrLf)
		vLineTotal = ESC & "3" & Chr(70)
		PortPut(ILPT0, vLineTotal)
		
		vTotQty = 0
		vTotDeductAmt = 0
		While Not rstI.EOF
			vItemName = rstI("ItemName") & ""
			vItemType = rstI("ItemType") & ""
			vTypeCap = rstI("PriceCap") & ""
			vTypePrice = Val(rstI("Price") & "")
			vTypeNo = Val(rstI("TypeNo") & "")
			vQty = Val(rstI("Qty") & "")
			vAmt2 = Val(rstI("Amt") & "")
			vOrderPID = rstI("OrderPID") & ""
			vRefKPType = rstI("RefKPType") & ""
			vServType = rstI("ServType") & ""
			
			' For a name ending in ")", the price caption 例 or 小 is cleared so it is not printed
			' after the name.
			If Microsoft.VisualBasic.Right(vItemName, 1) = ")" Then
				Select Case vTypeCap
					Case _T("例", ""), _T("小", "")
						vTypeCap = ""
				End Select
			End If
			
			vCheckNoServType = vItemName
			' The service type is shown in brackets unless mvChkNoServType is "Y" or the table
			' name starts with one of the three take-out or delivery texts. A TypeNo of 100 or
			' more, or type ND, adds "*ND".
			If vServType <> "" Then
				If mvChkNoServType <> "Y" Then
					Select Case Mid(vTblName, 1, 2)
						Case _T("外賣", ""), _T("外帶", ""), _T("外送", "")
						Case Else
							vCheckNoServType = vCheckNoServType & "[" & vServType & "]"
					End Select
				End If
			End If
			
			If (vTypeNo >= 100) Or (vItemType = "ND") Then
				vCheckNoServType = vCheckNoServType & "*ND"
			End If
			
			' A row from a different order ID prints a merged-table marker before it. The marker
			' is printed even when the row is then skipped for having zero quantity.
			If vOrderPID <> mvOrderPID Then
				vLineTotal = " ." & _T("併單桌", "") & ":" & vOrderPID & "."
				PortPut(ILPT0, vLineTotal & vbCrLf)
				mvOrderPID = vOrderPID
			End If
			
			If vQty = 0 Then GoTo NextRs
			
			' The total quantity counts S2/S3/SX rows and rows of any other unlisted type. S1/SN
			' rows and A1/AN/T1/TN rows are never counted. With skip mode on, zero-priced S1/SN
			' rows take their price from the MenuItem Remark field when it is positive. For
			' example, a remark of 30 with a quantity of 2 gives an amount of 60. Zero-amount
			' add-on rows, and priced S2/S3/SX rows whose names start with "^", are dropped.
			Select Case vItemType
				Case "S1", "SN"
					If (msPrintCheckSkip = "Y") And (vTypePrice = 0) Then
						vPrice = 0
						vSQL = "Select Remark From MenuItem"
						vSQL = vSQL & " Where ItemName = " & QuotStr(vItemName, False)
						vSQL = vSQL & "   And TypeNo = " & Val(vTypeNo)
						rstS = goFC.Execute(vSQL)
						If Not rstS.EOF Then
							vPrice = Val(rstS("Remark") & "")
							If vPrice > 0 Then
								vTypePrice = vPrice
								vAmt2 = vTypePrice * vQty
							End If
						End If
					End If
				Case "S2", "S3", "SX"
					If msPrintCheckSkip = "Y" Then
						If Val(vAmt2) = 0 Then GoTo NextRs
						If (vTypePrice > 0) And (Mid(vItemName, 1, 1) = "^") Then GoTo NextRs
					End If
					vCheckNoServType = " -" & vCheckNoServType
					vTotQty = vTotQty + vQty
				Case "A1", "T1", "AN", "TN"
					If (msPrintCheckSkip = "Y") And (Val(vAmt2) = 0) Then GoTo NextRs
					vCheckNoServType = " (" & vCheckNoServType & ")"
				Case Else
					vTotQty = vTotQty + vQty
			End Select
			
			vRemarkI = ""
			' Negative-priced rows feed the deduction total, except rows named 支出 and types IA,
			' NS, SN and SX. With mvChkNoDeductDetail "Y", a row with no RefKPType whose name does
			' not start with 支出 is only added to the total and is not printed.
			If vTypePrice < 0 Then
				If mvChkNoDeductDetail = "Y" Then
					If (vRefKPType = "") And Not (Mid(vItemName, 1, 2) = _T("支出", "")) Then
						vTotDeductAmt = vTotDeductAmt + Val(vAmt2)
						GoTo NextRs
					End If
				End If
				' In sorted mode, the grouped row has no Remark, so the matching ungrouped ORDERI
				' rows are read in order time. Their Amt values are summed and their remarks
				' concatenated. For example, two rows with amounts -20 and -30 add -50.
				If msPrintCheckSort = "Y" Then
					vSQL = "Select Remark, Amt "
					vSQL = vSQL & " From ORDERI"
					vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
					vSQL = vSQL & "   AND OrderPID = " & QuotStr(vOrderPID, False)
					vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName, False)
					vSQL = vSQL & "   AND Price = " & Val(vTypePrice)
					vSQL = vSQL & " order by OrderTime"
					rstS = goFC.Execute(vSQL)
					While Not rstS.EOF
						If vItemName <> _T("支出", "") Then
							Select Case vItemType
								Case "IA", "NS", "SN", "SX"
								Case Else
									vTotDeductAmt = vTotDeductAmt + Val(rstS("Amt") & "")
							End Select
						End If
						vRemarkI = vRemarkI & rstS("Remark")
						rstS.MoveNext()
					End While
				Else
					If vItemName <> _T("支出", "") Then
						Select Case vItemType
							Case "IA", "NS", "SN", "SX"
							Case Else
								vTotDeductAmt = vTotDeductAmt + vAmt2
						End Select
					End If
					vRemarkI = rstI("Remark") & ""
				End If
				If vRemarkI <> "" Then
					vCheckNoServType = vCheckNoServType & "[" & vRemarkI & "]"
				End If
			Else
				' For ordinary rows, remarks are shown only with the item-remark option on. They
				' are fetched the same way as for negative-priced rows, but nothing is added to
				' the deduction total.
				If msPrintCheckItemRemark = "Y" Then
					If msPrintCheckSort = "Y" Then
						vSQL = "Select Remark, Amt "
						vSQL = vSQL & " From ORDERI"
						vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
						vSQL = vSQL & "   AND OrderPID = " & QuotStr(vOrderPID, False)
						vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName, False)
						vSQL = vSQL & "   AND Price = " & Val(vTypePrice)
						vSQL = vSQL & " order by OrderTime"
						rstS = goFC.Execute(vSQL)
						While Not rstS.EOF
							vRemarkI = vRemarkI & rstS("Remark")
							rstS.MoveNext()
						End While
					Else
						vRemarkI = rstI("Remark") & ""
					End If
					
					If vRemarkI <> "" Then
						vCheckNoServType = vCheckNoServType & "[" & vRemarkI & "]"
					End If
				End If
			End If
			
			vMinus = ""
			' A row with a price but a zero amount is printed as complimentary. Its notional value
			' is quantity times price, so 2 at 60 shows " x2(120)" unless mvPrintCheckNoFreeAmt
			' hides the value. Text that fits 32 by LenB is padded so the "[招待]" tag lines up;
			' longer text gets the tag right after it.
			If (vTypePrice <> 0) And (vAmt2 = 0) And (vQty <> 0) Then
				vCkAmt = vQty * vTypePrice
				vAmt2 = _T("招待", "")
				vMinus = ""
				If vTypeCap = "" Then
					vMinus = vMinus & vItemName
				Else
					vMinus = vMinus & vItemName & "-" & vTypeCap
				End If
				If mvPrintCheckNoFreeAmt = "Y" Then
					vMinus = vMinus & " x" & vQty
				Else
					vMinus = vMinus & " x" & vQty & "(" & vCkAmt & ")"
				End If
				If LenB(vMinus) <= 32 Then
					vLineTotal = FixLenLeft(vMinus, 32)
					vLineTotal = vLineTotal & "[" & _T("招待", "") & "]"
					PortPut(ILPT0, vLineTotal & vbCrLf)
				Else
					vLineTotal = vMinus & "[" & _T("招待", "") & "]"
					PortPut(ILPT0, vLineTotal & vbCrLf)
				End If
			Else
				' A market-price caption (時價) prints the unit price in brackets instead of the
				' caption. When the text fits 30 by LenB, it is padded and the amount is
				' right-aligned in 7 places on the same line. Otherwise, the amount moves to the
				' next line after 31 spaces, the same column.
				If vTypeCap = "" Then
					vMinus = vMinus & vCheckNoServType
				ElseIf vTypeCap = _T("時價", "") Then
					vMinus = vMinus & vCheckNoServType & "(" & vTypePrice & ")"
				Else
					vMinus = vMinus & vCheckNoServType & "-" & vTypeCap
				End If
				vMinus = vMinus & " x" & vQty
				If LenB(vMinus) <= 30 Then
					vLineTotal = FixLenLeft(vMinus, 30)
					vLineTotal = vLineTotal & " " & FixLenRight(vAmt2, 7)
					PortPut(ILPT0, vLineTotal & vbCrLf)
				Else
					vLineTotal = vMinus
					PortPut(ILPT0, vLineTotal & vbCrLf)
					vLineTotal = Space(31) & FixLenRight(vAmt2, 7)
					PortPut(ILPT0, vLineTotal & vbCrLf)
				End If
			End If
NextRs:
			rstI.MoveNext()
		End While
		
		' Sorted mode prints the complimentary rows excluded from the first query here, grouped by
		' order, name, price type, caption, service type and price. They use the same 32-width
		' layout and are always tagged 招待.
		If msPrintCheckSort = "Y" Then
			vSQL = "SELECT i.OrderPID "
			vSQL = vSQL & "   , i.ItemName"
			vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
			vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
			vSQL = vSQL & " FROM ORDERI i "
			vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
			vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "
			vSQL = vSQL & " GROUP BY i.OrderPID"
			vSQL = vSQL & "   , i.ItemName"
			vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
			vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType"
			rstI = goFC.Execute(vSQL)
			
			While Not rstI.EOF
				vItemName = rstI("ItemName") & ""
				vTypeCap = rstI("PriceCap") & ""
				vQty = Val(rstI("Qty") & "")
				vTypePrice = Val(rstI("Price") & "")
				vCkAmt = vQty * vTypePrice
				vAmt2 = _T("招待", "")
				If (Val(vAmt2) = 0) And (UCase(vAckLine) = "F") Then vAmt2 = _T("招待", "")
				If vQty = 0 Then GoTo Next2
				vMinus = ""
				If vTypeCap = "" Then
					vMinus = vMinus & vItemName
				Else
					vMinus = vMinus & vItemName & "-" & vTypeCap
				End If
				If mvPrintCheckNoFreeAmt = "Y" Then
					vMinus = vMinus & " x" & vQty
				Else
					vMinus = vMinus & " x" & vQty & "(" & vCkAmt & ")"
				End If
				If LenB(vMinus) <= 32 Then
					vLineTotal = FixLenLeft(vMinus, 32)
					vLineTotal = vLineTotal & "[" & _T("招待", "") & "]"
					PortPut(ILPT0, vLineTotal & vbCrLf)
				Else
					vLineTotal = vMinus & "[" & _T("招待", "") & "]"
					PortPut(ILPT0, vLineTotal & vbCrLf)
				End If
Next2:
				rstI.MoveNext()
			End While
		End If
		
		' Closes the item table with normal print and tight spacing before the dash rule.
		vLineTotal = ESC & "!" & Chr(0)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = FS & "!" & Chr(0)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = ESC & "3" & Chr(20)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = "---------------------------------------"
		PortPut(ILPT0, vLineTotal & vbCrLf)
		
		' The registry setting chkCountItem adds the total counted quantity.
		If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
			vLineTotal = "                  <" & _T("合計", "") & ": " & vTotQty & _T("份", "") & ">"
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		vLineTotal = ESC & "3" & Chr(70)
		PortPut(ILPT0, vLineTotal)
		' The consumption amount is OrderAmt minus the summed deductions. For example, an OrderAmt
		' of 500 with deductions of -50 prints 550.
		If vTotDeductAmt <> 0 Then
			vLineTotal = _T("消費額", "") & ": " & FixLenRight(Format(vOrderAmt - vTotDeductAmt, gAmtFmt), 8) & _T("元", "")
			PortPut(ILPT0, vLineTotal & vbCrLf)
		Else
			vLineTotal = _T("消費額", "") & ": " & FixLenRight(Format(vOrderAmt, gAmtFmt), 8) & _T("元", "")
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		If Val(vService) > 0 Then
			vLineTotal = FixLenRight(Format(vService, gAmtFmt), 8) & _T("元", "")
			vLineTotal = _T("服務費", "") & ": " & vLineTotal & Chr(10)
			PortPut(ILPT0, vLineTotal)
		End If
		' The amount due is OrderAmt minus deductions plus service. For example, 500, 0 and 50
		' give 550. It is printed in enlarged print, which is reset to normal afterwards.
		If GetSetting("AP7", "KP", "chkPrintSalesTotal", "") = "Y" Then
			vLineTotal = ESC & "!" & Chr(32)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = FS & "!" & Chr(4)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = _T("應收金額", "") & ": " & Format(vOrderAmt - vTotDeductAmt + vService, gAmtFmt) & _T("元", "")
			PortPut(ILPT0, vLineTotal & vbCrLf)
			vLineTotal = ESC & "!" & Chr(0)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = FS & "!" & Chr(0)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = "-------------------------------------"
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		
		' Customer app "YAYA" labels the deduction total as points deducted; every other app uses
		' the general deduction label.
		If vTotDeductAmt <> 0 Then
			If gvCustApp = "YAYA" Then
				vLineTotal = _T("扣點額", "") & ": " & FixLenRight(Format(vTotDeductAmt, gAmtFmt), 8) & _T("元", "")
			Else
				vLineTotal = _T("抵扣額", "") & ": " & FixLenRight(Format(vTotDeductAmt, gAmtFmt), 8) & _T("元", "")
			End If
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		
		' The discount is shown with a leading minus. The OCHECK remark is appended in angle
		' brackets unless chkNoDiscountNote is "Y".
		If Val(vDiscount) > 0 Then
			If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then
				vLineTotal = FixLenRight("-" & Format(vDiscount, gAmtFmt), 8) & _T("元", "")
				vLineTotal = _T("折扣額", "") & ": " & vLineTotal & Chr(10)
			Else
				If vRemark = "" Then
					vLineTotal = FixLenRight("-" & Format(vDiscount, gAmtFmt), 8) & _T("元", "")
				Else
					vLineTotal = FixLenRight("-" & Format(vDiscount, gAmtFmt), 8) & _T("元", "") & " " & " <" & vRemark & ">"
				End If
				vLineTotal = _T("折扣額", "") & ": " & vLineTotal & Chr(10)
			End If
			PortPut(ILPT0, vLineTotal)
		End If
		
		If Val(vTax) > 0 Then
			vLineTotal = FixLenRight(Format(vTax, gAmtFmt), 8) & _T("元", "")
			vLineTotal = mvTaxCap & ":" & vLineTotal & Chr(10)
			PortPut(ILPT0, vLineTotal)
		End If
		
		' The stored-value deduction adds the balance read from CUST only when the check type is
		' "4".
		If Val(vDeductAmt) <> 0 Then
			vLineTotal = FixLenRight(Format(vDeductAmt, "#,##0"), 8) & _T("元", "") & " "
			vLineTotal = gvDeductAmtCap + ": " + vLineTotal
			If gvCustCheckType = "4" Then
				vLineTotal = vLineTotal & ", " & _T("餘額", "") & ": " & Format(ivBalance, "#,##0")
			End If
			vLineTotal = vLineTotal & Chr(10)
			PortPut(ILPT0, vLineTotal)
		End If
		
		If vTblName = _T("會員加值", "") Then
			If gvCustCheckType = "4" Then
				vLineTotal = _T("加值後餘額", "") & ": " & Format(ivBalance, "#,##0")
				vLineTotal = vLineTotal & Chr(10)
				PortPut(ILPT0, vLineTotal)
			End If
		End If
		' Feeds one line, then prints the check total in enlarged print padded by FixLenRight, and
		' resets to normal print.
		vLineTotal = ESC & "d" & Chr(1)
		PortPut(ILPT0, vLineTotal)
		
		vLineTotal = ESC & "!" & Chr(48)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = FS & "!" & Chr(12)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = _T("總金額", "") & ": " & Format(vAmt, gAmtFmt) & _T("元", "")
		vLineTotal = FixLenRight(vLineTotal, PASSTHROUGH)
		PortPut(ILPT0, vLineTotal & vbCrLf)
		vLineTotal = ESC & "!" & Chr(0)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = FS & "!" & Chr(0)
		PortPut(ILPT0, vLineTotal)
		PortPut(ILPT0, vbCrLf)
		
		vCashPayType = ""
		vMainPayType = ""
		vCreditCardPayType = ""
		vOtherPayType = ""
		vLineTotal = ""
		' Pay type "X" lists every non-zero tender in brackets. Other pay types do this only when
		' cash was also paid. getMainPayType supplies the captions for PayAmt1 to PayAmt4. Cash is
		' printed when non-zero, while the other tenders are printed only when positive.
		If vPayType = "X" Then
			Call getMainPayType(vCashPayType, vMainPayType, vCreditCardPayType, vOtherPayType)
			PortPut(ILPT0, "  (")
			
			If vCashAmt <> 0 Then vLineTotal = vLineTotal & _T("現金", "") & ":" & Format(vCashAmt, gAmtFmt) & " "
			If vPayAmt1 > 0 Then vLineTotal = vLineTotal & vCashPayType & ":" & Format(vPayAmt1, gAmtFmt) & " "
			If vPayAmt2 > 0 Then vLineTotal = vLineTotal & vMainPayType & ":" & Format(vPayAmt2, gAmtFmt) & " "
			If vPayAmt3 > 0 Then vLineTotal = vLineTotal & vCreditCardPayType & ":" & Format(vPayAmt3, gAmtFmt) & " "
			If vPayAmt4 > 0 Then vLineTotal = vLineTotal & vOtherPayType & ":" & Format(vPayAmt4, gAmtFmt)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = ")" & vbCrLf
			PortPut(ILPT0, vLineTotal)
		ElseIf (vPayType <> "") And (vCashAmt <> 0) Then
			Call getMainPayType(vCashPayType, vMainPayType, vCreditCardPayType, vOtherPayType)
			vLineTotal = "  ("
			PortPut(ILPT0, vLineTotal)
			vLineTotal = ""
			If vCashAmt <> 0 Then vLineTotal = vLineTotal & _T("現金", "") & ":" & Format(vCashAmt, gAmtFmt) & " "
			If vPayAmt1 > 0 Then vLineTotal = vLineTotal & vCashPayType & ":" & Format(vPayAmt1, gAmtFmt) & " "
			If vPayAmt2 > 0 Then vLineTotal = vLineTotal & vMainPayType & ":" & Format(vPayAmt2, gAmtFmt) & " "
			If vPayAmt3 > 0 Then vLineTotal = vLineTotal & vCreditCardPayType & ":" & Format(vPayAmt3, gAmtFmt) & " "
			If vPayAmt4 > 0 Then vLineTotal = vLineTotal & vOtherPayType & ":" & Format(vPayAmt4, gAmtFmt)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = ")" & vbCrLf
			PortPut(ILPT0, vLineTotal)
		End If
		
		' The change message passed by the caller is printed only for billed checks with the
		' change option on.
		If (msPrintCheckChange = "Y") And (vBillTime <> "") Then
			If pvChangeMsg = "" Then
				vReCheckAmt = ""
			Else
				vReCheckAmt = pvChangeMsg
			End If
			If vReCheckAmt <> "" Then
				vLineTotal = vReCheckAmt & vbCrLf
				PortPut(ILPT0, vLineTotal)
			End If
		End If
		
		' The signature line appears only when the payment description is exactly "(複式)" or
		' "(公司招待)". It uses the same 16-character masking rule as the customer line above.
		If vCustNO <> "" Then
			If (mvPayTypeDscp = "(" & _T("複式", "") & ")") Or (mvPayTypeDscp = "(" & _T("公司招待", "") & ")") Then
				If (Len(vCustNO) >= 16) And (vPayType <> "") Then
					vLineTotal = " SIGN:[XXXX-XXXX-XXXX-" & Mid(vCustNO, Len(vCustNO) - 3, 4) & "] "
				Else
					vLineTotal = " SIGN:[" & vCustNO & "] "
				End If
				PortPut(ILPT0, vLineTotal & vbCrLf)
			End If
		End If
		
		If (gsBatchKey <> "") Or (gvCustCheckType = "V") Then
			vLineTotal = ""
			PortPut(ILPT0, vLineTotal & vbCrLf)
			vLineTotal = "VIP: " & vVIPNo & "/" & vOrderPID
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		vCheckNoTime = ""
		' The seat time is the FileDate of the earliest ORDERH row for the check.
		If mvPrintCheckEnterTime = "Y" Then
			vSQL = "SELECT *"
			vSQL = vSQL & " FROM ORDERH h "
			vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
			vSQL = vSQL & " order by FileDate "
			rstS = goFC.Execute(vSQL)
			If Not rstS.EOF Then
				vCheckNoTime = "<" & _T("入座時間", "") & ":" & Format(rstS("FileDate"), "HH:mm") & ">"
			End If
		End If
		
		' mvChkLPTRemarkDW puts the seat time and slip remark on separate lines, with the remark
		' enlarged. Otherwise, both share one line, which is printed only when either one is
		' present.
		If mvChkLPTRemarkDW = "Y" Then
			vLineTotal = ""
			PortPut(ILPT0, vbCrLf)
			vLineTotal = vCheckNoTime
			PortPut(ILPT0, vLineTotal & vbCrLf)
			vLineTotal = ESC & "!" & Chr(12)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = FS & "!" & Chr(4)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = mvSlipRemark
			PortPut(ILPT0, vLineTotal & vbCrLf)
			vLineTotal = ESC & "!" & Chr(0)
			PortPut(ILPT0, vLineTotal)
			vLineTotal = FS & "!" & Chr(0)
			PortPut(ILPT0, vLineTotal)
		ElseIf vCheckNoTime <> "" Or mvSlipRemark <> "" Then
			PortPut(ILPT0, vbCrLf)
			vLineTotal = vCheckNoTime & "  " & mvSlipRemark
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		If mvSlipRemark1 <> "" Then
			vLineTotal = "  " & mvSlipRemark1
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		If mvSlipRemark2 <> "" Then
			vLineTotal = "  " & mvSlipRemark2
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		If mvSlipRemark3 <> "" Then
			vLineTotal = "  " & mvSlipRemark3
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		If mvSlipRemark4 <> "" Then
			vLineTotal = "  " & mvSlipRemark4
			PortPut(ILPT0, vLineTotal & vbCrLf)
		End If
		
		' Ends the slip. FS S sets the double-byte character spacing to 0, ESC d feeds four lines
		' and GS V cuts the paper. The function returns True only after these commands are sent.
		vLineTotal = FS & "S" & Chr(0) & Chr(0)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = ESC & "d" & Chr(4)
		PortPut(ILPT0, vLineTotal)
		vLineTotal = GS & "V" & Chr(1)
		PortPut(ILPT0, vLineTotal)
		TM_LPTCheck = True
		
ExitProc:
		' Resume Next keeps the port close from re-entering ErrProc, so the port is closed on
		' success, early exit and error alike.
		On Error Resume Next
		Call PortClose(ILPT0)
		Exit Function
		
ErrProc:
		Call ErrorProc("TM_lptCheck")
		GoTo ExitProc
		Resume Next
	End Function
End Class
