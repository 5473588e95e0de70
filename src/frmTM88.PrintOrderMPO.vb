' Prints one stored pre-order as a ticket on the named printer through the VSPrinter control,
' returning True only when the document is fully sent. The header row comes from po_h and picks
' what goes in the heading, and the MPOInfoType parameter picks which heading layout is used. The
' item rows come from PO_I in ListNo order and become two-column table rows, followed by an item
' count and the order date. The font-size fields and the rule position and width fields are read
' here but assigned elsewhere, so they must be set before the call. Any failure leads to the Exit_
' label, which discards the unfinished document.
Option Compare Text

Imports ADODB
Imports VSPrinter8Lib

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Font size for the item rows; miPrintOrderFontSizeH is used for the title line.
    ''' </summary>
    Private miPrintOrderFontSize As Integer
    Private miPrintOrderFontSizeH As Integer
    ''' <summary>
    ''' Left x and length of every full-width horizontal rule drawn on the ticket.
    ''' </summary>
    Private mvXLT As Integer
    Private mvWidth As Integer
    Friend WithEvents vsp As AxVSPrinter8Lib.AxVSPrinter

    ''' <summary>
    ''' Declared without As, so the result is an Object holding a Boolean; psPrinter is assigned to
    ''' the control's Device before anything is printed.
    ''' </summary>
    Public Function PrintOrderMPO(ByVal psOrderNo As String, ByVal psPrinter As String)
        On Error GoTo Err_

        Dim S As String
        Dim vPrintFooterTextRig As String
        ' Starting at False makes every early exit reach KillDoc at Exit_.
        PrintOrderMPO = False
        Dim vRs As FitsRS, vRs2 As FitsRS
        Dim vMPOInfoType As String
        Dim vErrInfo As String = ""
        Dim vPayType As String
        Dim vAmt As String, vPayedAmt As String
        Dim vOrderDate As String
        Dim vItemCnt As Integer
        Dim vCust As String, vTel1 As String, vRemark As String
        Dim vFileDate As String
        Dim vShipTime As String
        Dim vShipDate As String
        Dim vShipCust As String
        Dim vSourceName As String = ""

        Dim vMsg As String, vRet As String, vMPO As String
        Dim vAmt0 As Decimal
        Dim vPrtName As String, vItemName As String, vItemType As String
        Dim vTableFmt As String
        Dim vTo As String
        Dim vNo As String, vPop As Integer
        Dim vCnt As Integer
        Dim vPrice0 As Decimal = 0
        Dim vQty As Decimal
        Dim vPrice As Decimal
        Dim vAmt2 As Decimal
        Dim vItemID As String
        Dim vVF00 As Decimal
        Dim vUserInfo0 As String, vUserInfo As Object, vTimeInfo As String
        Dim vBuy1 As Integer
        Dim vPriceCap As String
        Dim vRemark1 As String
        Dim vRemark0 As String

        vPrice0 = 0
        vAmt2 = 0
        vAmt0 = 0
        vRemark0 = ""
        vUserInfo0 = ""

        vsp.Device = psPrinter
        WriteLog("PrintOrderMPO:" & psOrderNo & "/" & vsp.Device)

        ' An empty or unlisted value falls to the Case Else heading layout below.
        vMPOInfoType = goFC.Param("MPOInfoType", "")
        vSQL = "Select * From po_h "
        vSQL = vSQL & " Where orderno = " & QuotStr(psOrderNo, False)
        vRs = goFC.Execute(vSQL, 0)
        ' With no header row nothing is printed, PO_I is never queried and the result stays False.
        If vRs.EOF Then
            vErrInfo = _T("無法讀取PO_H資料", "")
            WriteLog(vErrInfo)
        Else
            ' Appending "" turns DBNull fields into empty strings, so the later comparisons with
            ' "" work.
            vShipDate = (vRs.Item("shipdate") & "")
            vShipTime = (vRs.Item("shiptime") & "")
            vCust = (vRs.Item("custname") & "")
            vTel1 = (vRs.Item("tel1") & "")
            vShipCust = (vRs.Item("ShipCustName") & "")
            vPayType = (vRs.Item("PayType") & "")
            vRemark = (vRs.Item("remark") & "")
            vAmt = (vRs.Item("Amt") & "")
            vPayedAmt = (vRs.Item("PayedAmt") & "")
            ' A zero deposit is blanked, so the Case Else layout skips its deposit line; the
            ' comparison is on text, so a stored "0.00" would not be blanked.
            If vPayedAmt = "0" Then
                vPayedAmt = ""
            End If

            vOrderDate = (vRs.Item("OrderDate") & "")
            vErrInfo = vCust & "/" & vShipDate & "/" & vTel1 & "/" & vShipTime & "/" & vRemark
            WriteLog(vErrInfo)
            vFileDate = (vRs.Item("FileDate") & "")

            With vsp
                .PhysicalPage = True
                .Orientation = OrientationSettings.orPortrait  '直印,橫印
                .TableBorder = CType(10, TableBorderSettings)
                .Preview = False
                .AbortWindow = False
            End With

            vPrtName = ""
            vPrtName = "00."
            vSQL = "Select * From PO_I Where orderno = " & QuotStr(psOrderNo, False)
            vSQL = vSQL & " Order By ListNo "
            vRs2 = goFC.Execute(vSQL, 0)
            ' Items missing means StartDoc is never called; the KillDoc at Exit_ then runs under
            ' On Error Resume Next.
            If vRs2.EOF Then
                vErrInfo = _T("無法讀取PO_I資料", "")
                WriteLog(vErrInfo)
            Else
                vPrtName = "10."
                vMPO = ""
                vUserInfo = "MPO"
                vMPO = _T("預點單", "") & " - " & psOrderNo

                vPrtName = "11."
                ' The document is started only after both the header and at least one item row
                ' were read.
                vsp.StartDoc()
                ' "Y" selects the two-column layouts below, with name and quantity but no amount.
                vPrintFooterTextRig = "Y"

                With vsp
                    .MarginLeft = 350
                    .MarginRight = 350
                    ' In every table string below, "#" separates columns and ";" ends a row.
                    .TableSep = "#;"
                    .TextAlign = TextAlignSettings.taCenterBottom
                    .CurrentY = 200
                    .CurrentX = 500
                    .FontName = _T("細明體", "")
                    .FontSize = miPrintOrderFontSizeH
                    .FontBold = True
                    .CtlText = _T("MPO預點單", "") & vbCrLf
                    .LineSpacing = 110
                    .SpaceBefore = 50
                    vPrtName = "21."
                    Select Case vMPOInfoType
                        Case "A"
                            .Paragraph = "取餐日期: " & vShipDate
                            .Paragraph = "取餐時間: " & vShipTime
                            .Paragraph = "客戶名稱: " & vCust
                            .Paragraph = "聯絡電話: " & vTel1
                            .Paragraph = "金額: " & vAmt
                            .Paragraph = "已付: " & vPayedAmt
                            .Paragraph = "付款別: " & vPayType
                        Case "B"
                            .Paragraph = "取餐日期: " & vShipDate
                            .Paragraph = "取餐時間: " & vShipTime
                            .Paragraph = "客戶名稱: " & vCust
                            ' The pickup customer is shown in brackets only when set and
                            ' different; Option Compare Text makes a case-only difference count as
                            ' equal.
                            If vCust <> vShipCust And vShipCust <> "" Then
                                .Paragraph = "[" & vShipCust & "]"
                            End If
                            .Paragraph = "聯絡電話: " & vTel1
                            .Paragraph = "訂金: " & vPayedAmt

                            If vRemark <> "" Then
                                ' The remark uses size 13 with an extra gap of 30; the size is put
                                ' back to 12 after the Select.
                                .FontSize = 13
                                .CurrentY = .CurrentY + 30
                                .Paragraph = "  " & vRemark
                            End If
                        Case Else
                            ' This layout prints only the fields that are not blank.
                            If vCust <> "" Then .Paragraph = "[" & vCust & "]"
                            If vCust <> vShipCust And vShipCust <> "" Then
                                .Paragraph = "[" & vShipCust & "]"
                            End If
                            If vShipTime <> "" Then .CtlText = "時間: " & vShipTime & vbCrLf
                            If vPayedAmt <> "" Then .Paragraph = "訂金: " & vPayedAmt
                            If vRemark <> "" Then
                                .FontSize = 13
                                .CurrentY = .CurrentY + 30
                                .CtlText = "  " & vRemark & vbCrLf
                            End If
                    End Select
                    .FontSize = 12
                    .CurrentY = .CurrentY + 90
                    .Paragraph = vMPO
                    vTimeInfo = Format(Now, "HH:mm")
                    ' vUserInfo always holds "MPO" here and is passed to FixLenLeft with a length
                    ' of 6.
                    .Paragraph = _T("點單:", "") & " " & vTimeInfo & "   " & _T("人員:", "") & FixLenLeft(CType(vUserInfo, String), 6)
                    .CurrentY = .CurrentY + 50
                    .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                    .FontBold = False
                    .TableBorder = TableBorderSettings.tbNone
                    vPrtName = "22."
                    If vPrintFooterTextRig = "Y" Then
                        ' Heading format: a left-aligned 2650-wide name column and a right-aligned
                        ' 900-wide quantity column, matching the item row widths so the columns
                        ' line up.
                        vTableFmt = "<2650#>900"
                        vMsg = "      " & _T("品名", "") & "#" & _T("數量", "") & ";"
                    Else
                        vTableFmt = "<2250#^700#>700"
                        vMsg = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("金額", "") & ";"
                    End If
                    .AddTable(vTableFmt, "", vMsg)
                    .FontBold = False
                    .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                    .CurrentY = .CurrentY + 100
                End With

                vPrtName = "23."
                vAmt0 = 0
                vCnt = 0
                vVF00 = 0
                vsp.TextAlign = TextAlignSettings.taCenterBottom
                vsp.FontSize = miPrintOrderFontSize
                vsp.FontBold = False
                If vPrintFooterTextRig = "Y" Then
                    vTableFmt = "2650#>900"
                Else
                    vTableFmt = "2400#>450#>800"
                End If

                vRemark1 = ""
                vRemark1 = ""
                vBuy1 = 0

                ' Each PO_I row becomes at most one item row plus an optional remark row; Next_0
                ' skips straight to MoveNext.
                While Not vRs2.EOF
                    vPrtName = "31."
                    vItemName = (vRs2.Item("ItemName") & "")
                    vItemType = (vRs2.Item("ItemType") & "")
                    vQty = ValFS(vRs2.Item("Qty") & "")
                    vPrice = ValFS(vRs2.Item("Price") & "")
                    vAmt2 = ValFS(vRs2.Item("Amt") & "")
                    vPriceCap = (vRs2.Item("PriceCap") & "")
                    vRemark1 = (vRs2.Item("Remark") & "")
                    vRemark0 = ""
                    ' For names ending in ")" the two captions compared here are dropped; for
                    ' other names only the one checked on the Else branch is dropped.
                    If Len(vItemName) > 0 AndAlso Mid(vItemName, Len(vItemName), 1) = ")" Then
                        Select Case vPriceCap
                            Case _T("例", ""), _T("小", "")
                                vPriceCap = ""
                        End Select
                    Else
                        If vPriceCap = _T("時價", "") Then vPriceCap = ""
                    End If

                    vPrtName = "32."
                    ' Names ending in ".." are neither printed, counted nor totalled, e.g. "Tea.."
                    ' is skipped; the length check keeps RightFS from being asked for two
                    ' characters of a shorter string.
                    If vItemName.Length > 1 Then
                        If RightFS(vItemName, 2) = ".." Then GoTo Next_0
                    End If

                    ' A "------" row draws a separator 3500 long from the left margin and is not
                    ' counted.
                    If vItemName = "------" Then
                        vsp.CurrentY = vsp.CurrentY + 100
                        vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, 3500, vsp.CurrentY)
                        vsp.CurrentY = vsp.CurrentY + 200
                    Else
                        ' Rows with a negative price are still printed and summed but do not raise
                        ' the item count.
                        If vPrice >= 0 Then vCnt += 1

                        vPrtName = "33."
                        ' Option Compare Text makes these type codes match in either case; S1, SN,
                        ' T1 and TN leave vVF00 unchanged, and every other type adds its quantity.
                        Select Case vItemType
                            Case "S1", "SN"
                            Case "S2", "SX"
                                vItemName = "〜" & vItemName
                                ' A short remark is folded into the name and cleared so it is not
                                ' printed again on its own row, e.g. "〜Soup" (5 chars) plus "mild"
                                ' gives "〜Soup[mild]".
                                If vRemark1 <> "" And Len(vItemName) < 7 Then
                                    vItemName = vItemName & "[" & vRemark1 & "]"
                                    vRemark1 = ""
                                End If
                                vVF00 += vQty
                            Case "A1", "AN"
                                vItemName = " (" & vItemName & ")"
                                vVF00 += vQty
                            Case "T1", "TN"
                                vItemName = " (" & vItemName & ")"
                            Case Else
                                vVF00 += vQty
                        End Select
                        Select Case vItemType
                            Case "NS", "NI", "SN", "SX", "AN", "TN"
                                ' vBuy1 is an Integer, so each Decimal sum is converted with
                                ' banker's rounding, e.g. 12.5 becomes 12.
                                vBuy1 = vBuy1 + (vAmt2)
                        End Select

                        If vPrintFooterTextRig = "Y" Then
                            vMsg = vItemName
                            If vPriceCap <> "" Then vMsg = vMsg & "-" & vPriceCap
                            If vAmt2 = 0 And UCase(vRemark0) = "F" Then
                                vMsg = vMsg & "[" & _T("招待", "") & "]"
                            End If
                            vMsg = vMsg & "#" & CType(vQty, String) & ";"
                        Else
                            vMsg = ""
                            If vPriceCap = "" Then
                                vMsg = vMsg & vItemName & "#"
                            Else
                                vMsg = vMsg & vItemName & "-" & vPriceCap & "#"
                            End If
                            vMsg = vMsg & CType(vQty, String) & "#"
                            If vAmt2 = 0 And UCase(vRemark0) = "F" Then
                                vMsg = vMsg & _T("招待", "") & ";"
                            Else
                                vMsg = vMsg & CType(vAmt2, String) & ";"
                            End If
                        End If
                        vPrtName = "34."
                        vsp.AddTable(vTableFmt, "", vMsg)
                        ' The remark gets its own single 3680-wide left-aligned row, prefixed with
                        ' an arrow.
                        If vRemark1 <> "" Then
                            vsp.AddTable("<3680;", "", " -> " & vRemark1 & ";")
                        End If
                        ' vAmt0 totals every printed item row, negative amounts included;
                        ' separator and skipped rows are left out.
                        vAmt0 = vAmt0 + vAmt2
                    End If
Next_0:
                    vRs2.MoveNext()
                End While

                vPrtName = "40."
                vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
                vsp.FontSize = 12
                vsp.FontBold = False
                vsp.CurrentY = vsp.CurrentY + 50
                ' E.g. three counted rows give " <共3項>" after passing through _T.
                vsp.Paragraph = " <" & _T("共", "") & CType(vCnt, String) & _T("項", "") & ">"
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.FontSize = 14
                vsp.FontBold = True
                vsp.TableBorder = TableBorderSettings.tbNone
                vsp.TextAlign = TextAlignSettings.taCenterBottom
                S = ""
                If S = "Y" Then
                    vTableFmt = ">1800#<1600;"
                    vMsg = _T("小計", "") & ":#" & FormatFS(vAmt0, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(vTableFmt, "", vMsg)
                End If

                vsp.FontBold = True
                vsp.TextAlign = TextAlignSettings.taCenterBottom
                vsp.FontSize = 10
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.CurrentX = mvXLT + 50
                vsp.FontBold = False
                ' The order date closes the ticket in brackets, in the smaller size-10 font.
                vsp.CtlText = "[" & vOrderDate & "] " & vbCrLf
                ' Only for this application setting, a "C" is printed in the font named "control"
                ' before the document ends.
                If gvCustApp = "MVP" Then
                    vsp.FontName = "control"
                    vsp.CtlText = "C"
                End If
                ' EndDoc runs only after every row is queued; the result becomes True only after
                ' it returns.
                vsp.EndDoc()

                PrintOrderMPO = True
            End If

        End If

' Errors here are ignored so that KillDoc can run even when no document was started; any
' unfinished document is discarded whenever the result is still False.
Exit_:
        On Error Resume Next
        If PrintOrderMPO = False Then vsp.KillDoc()
        Exit Function
Err_:
        ' The error is recorded under this procedure's name, then control resumes at Exit_ for
        ' cleanup, leaving the result False.
        ErrorSave("PrintOrderMPO", "")
        Resume Exit_
        Resume Next

    End Function

End Class
