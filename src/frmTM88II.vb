' Prints slips on a receipt printer in three ways. A take-out number slip is laid out through the
' VSPrinter control. Table-ordering QR code slips are sent as raw ESC/POS strings over a port
' opened with EP_Open. A database query tells whether an order is the first one still unprinted on
' its bill. The VSPrinter path relies on mvXLT and mvWidth for the left margin and rule width, and
' it reads a 58mm flag with GetSetting. The QR paths read the ordering URL from goFC parameters
' and build the QR payload from the table name, pass code and an OT= remark; both finish at L0,
' which closes the port. Option Compare Text makes every = and <> string test here
' case-insensitive, so "y" matches "Y" and "ot=" matches "OT=".
Option Compare Text

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base form is disposed even if disposing the component
        ' container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTM88))
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.vsp = New AxVSPrinter8Lib.AxVSPrinter()
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.fgTmp = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.pnlBottom.SuspendLayout()
        CType(Me.vsp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgTmp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        'pnlBottom
        Me.pnlBottom.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.pnlBottom.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlBottom.Controls.Add(Me.cmdExit)
        Me.pnlBottom.Controls.Add(Me.lblMsg)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 482)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(442, 40)
        Me.pnlBottom.TabIndex = 2
        'cmdExit
        Me.cmdExit.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdExit.Location = New System.Drawing.Point(369, 4)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(68, 35)
        Me.cmdExit.TabIndex = 13
        Me.cmdExit.Text = " 離開"
        Me.cmdExit.UseVisualStyleBackColor = True
        'lblMsg
        Me.lblMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMsg.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblMsg.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsg.Location = New System.Drawing.Point(8, 3)
        Me.lblMsg.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(356, 35)
        Me.lblMsg.TabIndex = 12
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        'vsp
        Me.vsp.Location = New System.Drawing.Point(5, 6)
        Me.vsp.Name = "vsp"
        Me.vsp.OcxState = CType(resources.GetObject("vsp.OcxState"), System.Windows.Forms.AxHost.State)
        Me.vsp.Size = New System.Drawing.Size(437, 469)
        Me.vsp.TabIndex = 3
        'fgTmp
        Me.fgTmp.ColumnInfo = "10,0,0,0,0,105,Columns:"
        Me.fgTmp.FixedCols = 0
        Me.fgTmp.FixedRows = 0
        Me.fgTmp.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgTmp.Location = New System.Drawing.Point(49, 64)
        Me.fgTmp.Name = "fgTmp"
        Me.fgTmp.NodeClosedPicture = Nothing
        Me.fgTmp.NodeOpenPicture = Nothing
        Me.fgTmp.OutlineCol = -1
        Me.fgTmp.Size = New System.Drawing.Size(224, 135)
        Me.fgTmp.TabIndex = 4
        Me.fgTmp.TreeColor = System.Drawing.Color.DarkGray
        Me.fgTmp.Visible = False
        'picLogo
        Me.picLogo.Image = CType(resources.GetObject("picLogo.Image"), System.Drawing.Image)
        Me.picLogo.Location = New System.Drawing.Point(189, 240)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(64, 43)
        Me.picLogo.TabIndex = 5
        Me.picLogo.TabStop = False
        Me.picLogo.Visible = False
        'frmTM88
        Me.C1SizerLight1.SetAutoResize(Me, True)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(442, 522)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.fgTmp)
        Me.Controls.Add(Me.vsp)
        Me.Controls.Add(Me.pnlBottom)
        Me.Name = "frmTM88"
        Me.Text = "TM88列印預覽視窗"
        Me.pnlBottom.ResumeLayout(False)
        CType(Me.vsp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgTmp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents C1SizerLight1 As C1.Win.C1Sizer.C1SizerLight
    ''' <summary>
    ''' fgTmp and picLogo are created hidden by the designer, and no method shown here uses them.
    ''' </summary>
    Friend WithEvents fgTmp As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox

    Public KPortSlipNo As Integer
    Dim msPrintCheckGroupND As String
    Private msPrintCheckDeductPay As String
    Private msPrintOrderOpenCode As String
    ''' <summary>
    ''' Read only by PrintMPO_QRCode, which splits it on "/" and prints each non-empty piece on its
    ''' own line.
    ''' </summary>
    Private msOpenQRCodeRemark As String
    Dim msKPAlertQty As String
    Private msPrintOrderNoAmt As String
    Private msPrintOrderTotal As String
    Private msPrintOrderSVC As String
    Private msPrintOrderTableAgain As String
    Private msPrintCheckSkip As String
    Dim msPrintCheckSort As String
    Dim msPrintCheckChange As String
    Dim mvSlipRemark As String
    Dim mvSlipRemark1 As String
    Dim mvSlipRemark2 As String
    Dim mvSlipRemark3 As String
    Dim mvSlipRemark4 As String
    Dim miPrintCheckFontSize As Integer
    Dim mvInvPrintPoint As String
    Dim mvTopMarginOrder As Integer
    Dim mvBELL_FLAG As Boolean
    Dim mvSortByType As String
    Dim msPrintKListTotal As String
    Dim miKPListFontSize As Integer
    Dim msPrintKListWithAmt As String
    Dim mvKListRemark As String
    Dim mvKPAddTblName As String
    Dim mvPrintTakeOutNo As String
    Dim mvPrintCheckNTAmt As String
    Dim mvPrintCheckLogo As String
    Dim mvPrintCheckBarCode As String
    Dim mvPrintCheckNoTblName As String
    Dim mvPrintCheckNoCheckNo As String
    Dim mvPrintCheckNoFreeAmt As String
    Dim msPrintCheckItemRemark As String
    Dim msPrintCheckHRemark As String
    Dim mvChkPrintCheck455Cut As String
    Dim mvPrintOrderNoTime As Object
    Dim msPrintOrderListAll As String
    Dim mvPrintOrderNoCustID As String
    Dim mvPrintOrderEnterTime As String
    Dim mvPrintOrderAddBox As String
    Dim mvPrintOrderAddLine As String
    Dim mvChkLPTRemarkDW As String
    Dim mvChkPrintKPremark As String
    Dim mvPrintPackRemark1 As String
    Dim mvPrintPackRemark2 As String
    Dim mvPrintPackFontSize As Single
    Dim mvChkNoDeductDetail As Object
    Dim mvPrintCheckNoTime As Object
    Dim msPrintCheckNoNo As Object
    Dim mvChkOrderSort As Object
    Dim mvCalcService As Object
    Dim mvServiceRate As Object
    Dim mvTaxCap As Object
    Dim mvTakeOutNS As Object
    Dim mvPrintCheckEnterTime As Object
    Dim msPrintCheckVipName As Object
    Dim mvPrintCheckCustName As Object
    Dim mvPackSumKPTYPE As Object
    Dim mvHRemark As Object
    Dim mvKPPrintESC As Object
    Dim mvKPNoTakeOut As Object
    Dim mvChkPrintKPortCust As Object
    Dim mvKPListFontSize As Object
    Dim mvKPItemFontSize As Object
    Dim mvPrintNoAmt As Object
    Dim mvKPTakeOutSplit As Object
    Dim mvBELL_ALL As Object
    Dim mvKPTakeOutRED As Object
    Dim miKPortTopMargin As Integer
    Dim mvSlipTopMargin As Integer
    Dim miKPListTopMargin As Integer
    Public KPortFORM As String
    Dim mvKPPrintMenuRemark As String
    Dim mvKPPriceCapTail As String
    Dim mvTakeOutNoSlip As String
    Dim mvKPReturnNoSlip As String
    Dim mvKPSlipA1Line As String
    Dim mvLogMode As String
    Dim mvKPFire As String
    Dim mvPrintKListENG As String
    Dim mvTKSlipRemark As String
    Dim mvChkKPortItemTime As String
    Dim mvKPChangeItemRed As String
    Dim mvKPItemRed2 As String
    Dim mvChkPrintKPItemRED As String
    Dim mvCheckNo As String
    Dim mvCustTotal As Integer
    Dim mvVIPNo As String
    Dim mvPrintSNo As String
    Dim mvYLT As Integer
    Dim mvHeight As Integer
    Dim mvHideTimeMark As String
    Dim mvPrintCheckINV As String
    Dim mvPrintCheckENG As String
    Dim mvKPSlipMinLen As Integer
    Dim mvKPAlertQty As Object
    Dim mvKPLongSize As Object
    Dim mvTblPreFix As Object
    ''' <summary>
    ''' Lays out a take-out number slip with the customer name, the current time, a ruled, bold,
    ''' large number block and configurable remark lines, then returns True when no error was
    ''' trapped on the way.
    ''' </summary>
    Public Function PrintToGo(ByVal psPrinter As String, ByVal psCheckNo As String)
        On Error GoTo L1

        Dim vPrintToGoRemark As String
        Dim vRemarks() As String
        Dim vRemark As String
        Dim vPrintCheck58mm As String
        Dim vFailed As Boolean

        ' Starts as False so that an error before EndDoc, or a failed run, never reports success.
        PrintToGo = False
        ' Any value other than Y, in any case, keeps the full mvWidth rule length instead of the
        ' fixed 2800.
        vPrintCheck58mm = GetSetting("AP7", "KP", "PrintCheck58mm", "")


        vsp.Device = psPrinter
        vsp.StartDoc()
        vsp.MarginLeft = mvXLT
        vsp.SpaceBefore = 50
        vsp.LineSpacing = 110
        vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taJustTop
        vsp.FontSize = 12
        vsp.Paragraph = gCustName
        vsp.FontSize = 11

        Dim vColFormat, vPrintOrderTime As String
        vColFormat = ">2800;"
        vPrintOrderTime = Format(Now, "MM/dd HH:mm")
        vsp.TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
        ' The one-column table format ">2800;" right-aligns the time stamp, for example "03/15
        ' 14:05", in a fixed-width cell under the name.
        vsp.AddTable(vColFormat, "", vPrintOrderTime)
        vsp.FontSize = 12
        If vPrintCheck58mm = "Y" Then
            vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + 2800, vsp.CurrentY)
        Else
            vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
        End If
        ' The 200 added to CurrentY before and after the number block keeps the large bold text
        ' clear of the two rules.
        vsp.CurrentY = vsp.CurrentY + 200
        vsp.FontSize = 20
        vsp.FontBold = True
        vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
        ' The number shown is RightFS applied to psCheckNo with 4, not the whole check number.
        vsp.Paragraph = "  號碼: " + RightFS(psCheckNo, 4)
        vsp.CurrentY = vsp.CurrentY + 200
        vsp.FontSize = 12
        vsp.FontBold = False
        If vPrintCheck58mm = "Y" Then
            vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + 2800, vsp.CurrentY)
        Else
            vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
        End If
        vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
        vsp.CurrentY = vsp.CurrentY + 200
        vsp.FontSize = 12
        vPrintToGoRemark = goFC.Param("PrintToGoRemark", "")
        ' In VB the text "\n" is a literal backslash followed by n, not a newline, so the
        ' parameter marks line breaks with those two characters: "Thanks\nSee you" prints two
        ' centred paragraphs.
        vRemarks = Split(vPrintToGoRemark, "\n")

        ' An empty PrintToGoRemark prints no remark paragraph at all.
        If vPrintToGoRemark <> "" Then
            For Each vRemark In vRemarks
                vsp.Paragraph = vRemark
            Next
        End If

        vsp.Paragraph = ""
        vsp.EndDoc()
        ' Because the handler resumes at the next statement, an error anywhere still lets the rest
        ' of the document run and reach here, and vFailed then turns the result into False.
        PrintToGo = Not vFailed
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorSave("frmTM88_PrintToGo", "")
        vFailed = True
        Resume Next
    End Function
    ''' <summary>
    ''' Private variant of PrintMPO_QRCode: it reports an open failure in a message box instead of
    ''' the log, uses ESC_QRCode_CMD, prints the pass code only for one customer app, and ends by
    ''' re-initialising instead of feeding and cutting.
    ''' </summary>
    Private Sub EscMPO_QRCode(ByVal psPrinter As String, ByVal pvTblName As String, ByVal pvLorraTixPassCode As String, ByVal pvHRemark As String)
        On Error GoTo L1

        Dim vPOut As IntPtr
        Dim vLineMsg As String
        Dim vBuffer1() As Byte
        Dim vPassCode, vHRemark As String
        Dim vUrl As String
        If Not EP_Open(psPrinter, vPOut, 9600, 0) Then
            vLineMsg = _T("出單機連線錯誤", "") + ":" + psPrinter
            frmMsg.ShowMsg(vLineMsg, "", False)
            GoTo L0
        End If
        ' ESC @ resets the printer so styles left over from an earlier job do not affect this
        ' slip.
        vLineMsg = ESC + "@"
        EP_Put(psPrinter, vPOut, vLineMsg)
        DoEvents()
        ' If the MPOUrl parameter is missing, a built-in default URL is used.
        If Not goFC.GetParamValue("MPOUrl", vUrl) Then vUrl = "http://192.168.1.101:3030/index.html"
        vPassCode = pvLorraTixPassCode
        vHRemark = pvHRemark '"OT=10"
        vLineMsg = ESC + "a" + Chr(1)  'Font Center
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = ESC + "!0" 'Font B雙倍大小
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = FS + "!" + Chr(12)  'Font B雙倍大小
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = "桌:" + pvTblName + vbLf + vbLf
        EP_Put(psPrinter, vPOut, vLineMsg)
        Dim vQRCodeMsg As String
        ' Only the table name is URL-escaped, so a table such as "A 1" becomes tblid=A%201; the
        ' pass code and remark are appended as given.
        vQRCodeMsg = vUrl + "?tblid=" + System.Uri.EscapeDataString(pvTblName)
        If vPassCode <> "" Then vQRCodeMsg = vQRCodeMsg + "&PassCode=" + vPassCode
        ' The header remark goes into the URL only when it starts with OT=, so pvHRemark "OT=10"
        ' appends "&OT=10", while any other remark is ignored.
        If LeftFS(vHRemark, 3) = "OT=" Then
            vQRCodeMsg = vQRCodeMsg + "&" + vHRemark
        End If
        vBuffer1 = ESC_QRCode_CMD(50, 6, 49, vQRCodeMsg)
        EP_Put(psPrinter, vPOut, vBuffer1)
        vLineMsg = vbLf
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = ESC + "!" + Chr(0)  'Font A
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = FS + "!" + Chr(0)  'Font A
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = "請用手機掃描我進行點餐" + vbLf
        EP_Put(psPrinter, vPOut, vLineMsg)
        ' Only this customer app prints the pass code under the scan prompt.
        If gvCustApp = "RALRENOR" Then
            vLineMsg = vbLf + "手機輸入密碼:" + vPassCode + vbLf
            EP_Put(psPrinter, vPOut, vLineMsg)
        End If
        vLineMsg = ESC + "@"  '/*** Initialize Printer ***/
        EP_Put(psPrinter, vPOut, vLineMsg)
        Pause(0.1) 'After short delay, in case usb cable is unplugged
L0:
        On Error Resume Next
        EP_Close(psPrinter, vPOut)
        Exit Sub
L1:
        ' Resume Next keeps sending the remaining commands after a failed write, and control then
        ' reaches L0, so the port is still closed.
        ErrorSave("frmTM88II_EscMPO_QRCode", "")
        Resume Next
    End Sub
    ''' <summary>
    ''' Returns True only when the bill has not been printed (pvPrintDate empty), pvOrderTime is
    ''' given, and no other unprinted order line (OPDate null) under pvOrderPID carries a different
    ''' OrderTime.
    ''' </summary>
    Private Function CheckFirstOrder(ByVal pvPrintDate As String, ByVal pvOrderPID As String, ByVal pvOrderTime As String) As Boolean
        On Error GoTo L1
        Dim rs As FitsRS
        Dim vCount As Integer
        CheckFirstOrder = False
        If pvOrderTime = "" Then Exit Function
        If pvPrintDate <> "" Then Exit Function
        vSQL = " SELECT Count(*) as ItemCount "
        vSQL = vSQL & " From ORDERI"
        vSQL = vSQL & " Where OrderPID = " & QuotStr(pvOrderPID, False)
        vSQL = vSQL & "   AND OPDate Is Null"
        vSQL = vSQL & "   AND OrderTime <> " & QuotStr(pvOrderTime, False)
        rs = goFC.Execute(vSQL, 0)
        vCount = ValFS(rs("ItemCount") & "")
        ' Any count above zero means an earlier batch is still open on the bill, so the result
        ' stays False.
        If vCount > 0 Then GoTo L0
        CheckFirstOrder = True
L0:
        On Error Resume Next
        rs.Close()
        Exit Function
L1:
        ErrorProc("frmTM88II_CheckFirstOrder")
        ' On a query error the result stays False, and execution goes back to L0 so the recordset
        ' is still closed.
        Resume L0
    End Function
    ''' <summary>
    ''' Public QR ordering slip that logs printer problems instead of showing them, and finishes
    ''' with a feed and a paper cut.
    ''' </summary>
    Public Sub PrintMPO_QRCode(ByVal psPrinter As String, ByVal pvTblName As String, ByVal pvLorraTixPassCode As String, ByVal pvHRemark As String)
        On Error GoTo L1

        Dim vPOut As IntPtr
        Dim vLineMsg As String
        Dim vBuffer1() As Byte
        Dim vPassCode As String
        Dim vUrl As String
        ' A printer that is not installed is only written to the log, and nothing is sent.
        If IsPrinterInstalled(psPrinter) = False Then
            vLineMsg = _T("出單機未安裝", "") + ":" + psPrinter
            WriteLog(vLineMsg)
            GoTo L0
        End If
        If Not EP_Open(psPrinter, vPOut, 9600, 0) Then
            vLineMsg = _T("無法開啟", "") + ":" + psPrinter
            WriteLog(vLineMsg)
            GoTo L0
        End If
        vLineMsg = ESC + "@"
        EP_Put(psPrinter, vPOut, vLineMsg)
        If Not goFC.GetParamValue("MPOUrl", vUrl) Then vUrl = "" Else vUrl = vUrl.Replace("HTTP:", "http:")
        ' The built-in default URL applies both when MPOUrl is missing and when it is set but
        ' empty.
        If vUrl = "" Then vUrl = "http://203.0.113.37:3030/index.html"
        ' vPassCode holds the MPO_PrintOpenMsg text here, printed under the scan prompt. The
        ' passcode sent in the URL is pvLorraTixPassCode.
        If Not goFC.GetParamValue("MPO_PrintOpenMsg", vPassCode) Then vPassCode = ""
        vLineMsg = ESC + "a" + Chr(1)  'Font Center
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = ESC + "!0" 'Font B雙倍大小
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = FS + "!" + Chr(12)  'Font B雙倍大小
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = _T("桌號: ", "") + pvTblName + vbLf + vbLf
        EP_Put(psPrinter, vPOut, vLineMsg)
        Dim vQRCodeMsg As String
        vQRCodeMsg = vUrl + "?tblid=" + System.Uri.EscapeDataString(pvTblName)
        If pvLorraTixPassCode <> "" Then vQRCodeMsg = vQRCodeMsg + "&PassCode=" + pvLorraTixPassCode
        If LeftFS(pvHRemark, 3) = "OT=" Then
            vQRCodeMsg = vQRCodeMsg + "&" + pvHRemark
        End If
        ' Built with ESC_QRCode_UTF8, whereas EscMPO_QRCode uses ESC_QRCode_CMD with the same
        ' leading arguments.
        vBuffer1 = ESC_QRCode_UTF8(50, 6, 49, vQRCodeMsg)
        EP_Put(psPrinter, vPOut, vBuffer1)
        vLineMsg = vbLf
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = ESC + "!" + Chr(0)  'Font A
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = FS + "!" + Chr(0)  'Font A
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = _T("請用手機掃描我進行點餐", "") + vbLf
        EP_Put(psPrinter, vPOut, vLineMsg)
        ' Printed only when MPO_PrintOpenMsg holds text, whatever the customer app is.
        If vPassCode <> "" Then
            vLineMsg = vPassCode + vbLf
            EP_Put(psPrinter, vPOut, vLineMsg)
        End If
        If msOpenQRCodeRemark <> "" Then
            Dim vRemark() As String
            Dim vCnt As Integer
            vRemark = Split(msOpenQRCodeRemark, "/")
            ' Empty pieces are skipped, so "Line A//Line B" prints just two lines, and a remark
            ' containing "/" cannot stay on one line.
            For vCnt = 0 To UBound(vRemark)
                If vRemark(vCnt) <> "" Then
                    vLineMsg = vRemark(vCnt) + vbLf
                    EP_Put(psPrinter, vPOut, vLineMsg)
                End If
            Next
        End If
        ' ESC d 4 feeds four lines, then GS V 1 sends the ESC/POS cut command.
        vLineMsg = ESC + "d" + Chr(4)
        EP_Put(psPrinter, vPOut, vLineMsg)
        vLineMsg = GS + "V" + Chr(1)
        EP_Put(psPrinter, vPOut, vLineMsg)
L0:
        On Error Resume Next
        EP_Close(psPrinter, vPOut)
        Exit Sub
L1:
        ' As in EscMPO_QRCode, Resume Next carries on after a failed write and falls into L0, so
        ' the port is closed on every path.
        ErrorSave("frmTM88II_PrintMPO_QRCode", "")
        Resume Next
    End Sub
End Class
