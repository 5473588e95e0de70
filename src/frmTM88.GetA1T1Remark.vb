' Loads the lines of one order whose item names end in "..", then groups each base line with the
' A1 or T1 lines that follow it. The result is one tab-separated row per group in fgTmp. A group's
' remark joins its A1/T1 names with "/", adding "xQty" and "(Amt)" where they apply. Its total
' adds their amounts to the base amount. Text comparison makes the item type check
' case-insensitive.
Option Compare Text

Imports C1.Win.C1FlexGrid.Classic

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    Private Sub GetA1T1Remark(ByVal pvOrderPID As Object, ByVal pvPrintDate As Object, ByVal pvOrderTime As Object)

        ' Any runtime error jumps to L1, which reports it and exits; rows already added stay in
        ' fgTmp.
        On Error GoTo L1

        Dim lrValue As Object
        Dim lrRemark As Object
        Dim item As Double


        Dim rs As FitsRS
        Dim lrRNo, lrRefKPTYpe, lrItemType, lrItemCode As Object
        Dim lrItemName, lrPriceCap, lrRemark1, lrPrice2 As Object
        Dim lrQty, lrAmt As Object
        Dim lrA1Code, lrA1, lrA1Qty, lrA1Amt As Object

        Dim lrA1Remark1 As String

        ' Keeps only the header row, so results from an earlier call are dropped.
        fgTmp.Rows = 1

        vSQL = " SELECT *"
        vSQL += " From ORDERI"
        vSQL += " Where OrderPID = " & QuotStr(pvOrderPID, False)
        ' An empty print date selects lines not yet printed (OPDate null); otherwise lines are
        ' matched on OrderDate.
        If pvPrintDate = "" Then
            vSQL += "   AND OPDate Is Null"
        Else
            vSQL += "   AND OrderDate = " & FitsDB.goFC.QuotDate(pvPrintDate)
        End If
        vSQL += "   AND itemname like '%..' "

        ' If the print-all flag is "Y" or no order time is given, lines from every order time are
        ' read.
        If msPrintOrderListAll = "Y" _
        Or pvOrderTime = "" _
        Then
            vSQL += "   ORDER BY FileDate, ListNo "
        Else
            vSQL += "   AND OrderTime = " & QuotStr(pvOrderTime, False)
            vSQL += "   ORDER BY ListNO"
        End If

        rs = FitsDB.goFC.Execute(vSQL, 0)

        If rs.EOF Then
            Return
        End If

        lrA1Remark1 = ""
        item = 0
        lrA1Code = ""
        lrA1Qty = 0
        lrA1Amt = 0
        lrRemark = """"

        Do While Not rs.EOF
            lrRNo = Val(rs("RNo") & "")
            lrRefKPTYpe = rs("RefKPType") & ""
            lrItemType = rs("ItemType") & ""
            lrItemCode = Val(rs("ItemCode") & "")
            lrItemName = rs("ItemName") & ""
            lrPriceCap = rs("PriceCap") & ""
            lrRemark1 = rs("Remark") & ""
            lrPrice2 = rs("Price") & ""
            lrQty = Val(rs("Qty") & "")
            lrAmt = Val(rs("Amt") & "")
            ' The first row always opens a group, even an A1/T1 row, whose own name is then also
            ' appended below.
            If lrA1Code = "" Then
                lrA1Code = lrItemName
                lrA1 = ""
                lrA1Remark1 = ""
                item = 0
                lrA1Qty = lrQty
                lrA1Amt = lrAmt
                lrRemark = lrRemark1
            End If
            Select Case lrItemType
                Case "A1", "T1"
                    If lrA1Remark1 = "" Then
                        lrA1Remark1 = lrItemName
                    Else
                        lrA1Remark1 = lrA1Remark1 + "/" + lrItemName
                    End If
                    ' Example: "Pearl.." with quantity 2 and amount 10 gives "Pearl..x2(10)", and
                    ' item becomes 10.
                    If lrQty > 1 Then
                        lrA1Remark1 = lrA1Remark1 & "x" & lrQty
                    End If
                    If lrAmt > 0 Then
                        lrA1Remark1 = lrA1Remark1 & "(" & lrAmt & ")"
                    End If
                    item = item + lrAmt
                ' Any other type closes the open group, written only if it gathered A1/T1 text,
                ' and starts a new group from this row.
                Case Else
                    If Trim(lrA1Remark1) <> "" Then
                        lrValue = lrA1Code & vbTab
                        lrValue = lrValue & lrA1Qty & vbTab
                        lrValue = lrValue & lrA1Amt & vbTab
                        lrValue = lrValue & lrRemark + "" + lrA1Remark1 & vbTab
                        ' Total column: base amount 50 plus item 10 gives 60.
                        lrValue = lrValue & lrA1Amt + item
                        fgTmp.AddItem(lrValue)
                    End If
                    lrA1Code = lrItemName
                    lrA1 = ""
                    lrA1Remark1 = ""
                    item = 0
                    lrA1Qty = lrQty
                    lrA1Amt = lrAmt
                    lrRemark = lrRemark1
            End Select
            rs.MoveNext()
        Loop

        ' Writes the group still open when the rows run out.
        If Trim(lrA1Remark1) <> "" Then
            lrValue = lrA1Code & vbTab
            lrValue = lrValue & lrA1Qty & vbTab
            lrValue = lrValue & lrA1Amt & vbTab
            lrValue = lrValue & lrRemark + "" + lrA1Remark1 & vbTab
            lrValue = lrValue & lrA1Amt + item
            fgTmp.AddItem(lrValue)
        End If

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("frmTM88_GetA1T1Remark")
        GoTo L0
        Resume Next

    End Sub

End Class
