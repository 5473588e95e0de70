' Computes the service charge for one order by reading its ORDERI lines and totalling each line's
' Amt. Lines whose item type or take-out status exempts them are summed separately and left out of
' the charge base. The charge rate is chosen from the TBLINFO table type, or from a "+S" suffix on
' the table name. Option Compare Text makes every string test here case-insensitive.
Option Compare Text

Imports ADODB

Partial Public Class frmTM88
	Inherits System.Windows.Forms.Form

	'For Starting The Service Cost 39.02.22 检查已选定的项目是否有服务费
	Function CalcOrderService(ByVal pvOPDate As Object, ByVal pvOrderPID As Object, ByVal pvAreaNo As Object, ByVal pvTblNo As Object, ByVal pvTblName As Object, ByRef pvService As Object, ByRef pvOrderAmt As Object, ByRef pvDeductAmt As Object) As Object
		On Error GoTo ErrorHandler
		Dim vItemAmt, vDeductAmt, vItemType As Object
		Dim vService As Integer
		Dim vTblType As String
		Dim vServType, vRefKPType, vTmp, vItemQty As Object
		Dim vRS As FitsRS
		Dim vNoServQty, vNoServiceAmt, vOrderAmt As Integer
		' Stays False unless the end is reached; on an error, ErrorProc runs and the ByRef outputs
		' are left unassigned.
		CalcOrderService = False
		vSQL = "SELECT * FROM ORDERI"
		' An empty date selects lines that have no OPDate yet; otherwise lines are matched on
		' OrderDate.
		If pvOPDate = "" Then
			vSQL = vSQL & "  Where OPDate Is Null"
		Else
			vSQL = vSQL & "  Where OrderDate = " & goFC.QuotDate(pvOPDate) '39.02.22 改用goFC.QuotDate
		End If
		vSQL = vSQL & "   AND ORDERPID = " & QuotStr(pvOrderPID, False)
		vSQL = vSQL & " ORDER BY RNo "
		vRS = goFC.Execute(vSQL, 0)
		vNoServQty = 0
		vNoServiceAmt = 0
		vOrderAmt = 0
		vDeductAmt = 0
		Do Until vRS.EOF
			vServType = ""
			vItemType = vRS!ItemType & ""
			vItemAmt = Val(vRS!Price & "")
			vItemQty = Val(vRS!Amt & "")
			vServType = vRS!ServType & ""
			vRefKPType = vRS!RefKPType & ""
			'若TBLINFO有外帶台 則按外帶計算服務費
			vTmp = Mid(vRS!Remark & "", 1, 2)
			' A remark starting with the take-out marker overrides the line's own ServType.
			If vTmp = _T("外帶", "") Then vServType = _T("外帶", "")
			' Every line counts toward the order total, exempt or not.
			vOrderAmt = vOrderAmt + vItemQty
			' NM lines are not added to vNoServQty, so they still bear the charge.
			Select Case vItemType
				Case "NI" '電子不計服務費項目 39.04.13 計算NoServiceAmt and vNoServQty
					vNoServQty = vNoServQty + vItemQty
					vNoServiceAmt = vNoServiceAmt + vItemQty
				Case "NM" '銷售數量不計服務費項目
					vNoServiceAmt = vNoServiceAmt + vItemQty
				Case "NS", "SN", "SX", "AN", "TN"
					vNoServQty = vNoServQty + vItemQty
				Case "IA"
					vNoServQty = vNoServQty + vItemQty
				Case Else
					If mvTakeOutNS = "Y" Then
						' When mvTakeOutNS is Y, lines for area 90 or above, table 0, or take-out
						' service are exempted.
						If Val(pvAreaNo) >= 90 Or pvTblNo = 0 Then
							vNoServQty = vNoServQty + vItemQty
						ElseIf vServType = _T("外帶", "") Then
							vNoServQty = vNoServQty + vItemQty
						End If
					End If
			End Select
			vRS.MoveNext()
		Loop

		vService = 0
		If mvCalcService = "Y" Then
			'依內用或外帶, 來計算外帶(+S)
			vTblType = ""
			vSQL = "Select * From TBLINFO"
			vSQL = vSQL & " WHERE TblName = " & QuotStr(pvTblName, False)
			vSQL = vSQL & "   AND AreaNo = " & Val(pvAreaNo)
			vRS = goFC.Execute(vSQL, 0)
			If Not vRS.EOF Then vTblType = vRS!TblType & ""
			Select Case vTblType
				Case "DS" '未指定內用則計算服務費 39.03.22
					' The rate is doubled. With a total of 1000, 200 exempt and a rate of 10:
					' 800*10*2/100 = 160, and Int(160.5) gives 160.
					vService = Int((vOrderAmt - vNoServQty) * Val(mvServiceRate) * 2 / 100 + 0.5)
				Case "NS" '無內含訂單不計服務費
					vService = 0
				Case Else
					If Strings.Right(pvTblName, 2) = "+S" Then
						'外帶或自取訂單計算服務費
						vService = Int((vOrderAmt - vNoServQty) * Val(mvServiceRate) * 2 / 100 + 0.5)
					Else
						vService = Int((vOrderAmt - vNoServQty) * Val(mvServiceRate) / 100 + 0.5)
					End If
			End Select
		ElseIf Strings.Right(pvTblName, 2) = "+S" Then
			' When service calculation is off, only "+S" tables are charged, at the single rate.
			vService = Int((vOrderAmt - vNoServQty) * Val(mvServiceRate) / 100 + 0.5)
		Else
			vService = 0
		End If
		pvService = vService
		pvOrderAmt = vOrderAmt
		pvDeductAmt = vDeductAmt

		CalcOrderService = True

ExitHandler:
		On Error Resume Next
		Exit Function

ErrorHandler:
		Call ErrorProc("frmTM88II_CalcOrderService")
		Resume ExitHandler
		Resume Next
	End Function
End Class
