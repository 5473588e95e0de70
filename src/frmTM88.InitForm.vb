' initForm loads the print options for frmTM88 into form-level fields and a few global gv fields.
' Most options come from goFC.GetParamValue, which returns True when the parameter exists and
' writes its value into the variable passed to it. A few come from GetSetting registry keys under
' "BK3" and "AP7". Yes/no flags fall back to "N" or "" when missing and are upper-cased when
' present; font sizes and the left margin get fixed defaults and range checks. The routine ends by
' setting up page mode and margins on vsp, and any run-time error is logged and skipped rather
' than aborting the load.
Option Compare Text
Imports ADODB
Imports System.Math
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs every read in sequence and has no return value; its results live only in the fields it
    ''' assigns. A field with no default branch, such as mvSortByType, keeps whatever value it held
    ''' before the call when its parameter is missing.
    ''' </summary>
    Public Sub initForm()
        ' Together with the Resume Next in the handler, an error in one statement is logged and
        ' execution goes on with the next statement. The load therefore never stops part-way, but
        ' the field being set when the error happened may keep its old value.
        On Error GoTo ErrorHandler
        Dim strVal As String
        Dim tmp As Object
        initCaption(Me, False)
        ' strVal is reused as a scratch buffer for several parameters read as text and then
        ' converted. Each use either checks the returned flag first or overwrites strVal directly,
        ' as the registry top-margin read does.
        strVal = ""

        ' These three layout values are fixed in code and are not read from any parameter or
        ' setting.
        mvYLT = 100
        mvWidth = 3680
        mvHeight = 8000

        ' The value is stored exactly as read, with no case change, so its contents pass through
        ' unchanged.
        If Not goFC.GetParamValue("OpenQRCodeRemark", strVal) Then
            msOpenQRCodeRemark = ""
        Else
            msOpenQRCodeRemark = strVal
        End If

        ' This pattern repeats for most flags below: a missing parameter gives "N", and a present
        ' one is upper-cased, so "y" and "Y" both end up stored as "Y".
        If Not goFC.GetParamValue("PrintKListTotal", msPrintKListTotal) Then
            msPrintKListTotal = "N"
        Else
            msPrintKListTotal = UCase(msPrintKListTotal)
        End If

        If Not goFC.GetParamValue("PrintCheckDeductPay", msPrintCheckDeductPay) Then
            msPrintCheckDeductPay = "N"
        Else
            msPrintCheckDeductPay = UCase(msPrintCheckDeductPay)
        End If
        '打印自定義异动
        If Not goFC.GetParamValue("PrintCheckGroupND", msPrintCheckGroupND) Then
            ' This flag, like several others below, defaults to "" rather than "N", so code
            ' testing it for "N" will not match when the parameter is absent.
            msPrintCheckGroupND = ""
        Else
            msPrintCheckGroupND = UCase(msPrintCheckGroupND)
        End If


        If Not goFC.GetParamValue("PrintOrderOpenCode", msPrintOrderOpenCode) Then
            msPrintOrderOpenCode = "N"
        Else
            msPrintOrderOpenCode = UCase(msPrintOrderOpenCode)
        End If

        If Not goFC.GetParamValue("PrintCheckSort", msPrintCheckSort) Then
            msPrintCheckSort = "N"
        Else
            msPrintCheckSort = UCase(msPrintCheckSort)
        End If

        If Not goFC.GetParamValue("PrintOrderNoAmt", msPrintOrderNoAmt) Then
            msPrintOrderNoAmt = "N" 'Default is N
        Else
            msPrintOrderNoAmt = UCase(msPrintOrderNoAmt)
        End If

        If Not goFC.GetParamValue("PrintOrderTotal", msPrintOrderTotal) Then
            msPrintOrderTotal = "N" 'Default is N
        Else
            msPrintOrderTotal = UCase(msPrintOrderTotal)
        End If


        If Not goFC.GetParamValue("PrintOrderSVC", msPrintOrderSVC) Then
            msPrintOrderSVC = "N"
        Else
            msPrintOrderSVC = UCase(msPrintOrderSVC)
        End If

        If Not goFC.GetParamValue("PrintOrderTableAgain", msPrintOrderTableAgain) Then
            msPrintOrderTableAgain = "N"
        Else
            msPrintOrderTableAgain = UCase(msPrintOrderTableAgain)
        End If

        If Not goFC.GetParamValue("PrintCheckSkip", msPrintCheckSkip) Then
            msPrintCheckSkip = "N"
        Else
            msPrintCheckSkip = UCase(msPrintCheckSkip)
        End If

        ' Remark text is kept verbatim and is not upper-cased, unlike the flags.
        If Not goFC.GetParamValue("KListRemark", mvKListRemark) Then
            mvKListRemark = ""
        End If

        ' The test is written the other way round from its neighbours, but the outcome is the
        ' same: the value is upper-cased when found and set to "" when not.
        If goFC.GetParamValue("KPAddTblName", mvKPAddTblName) Then
            mvKPAddTblName = UCase(mvKPAddTblName)
        Else
            mvKPAddTblName = ""
        End If

        If Not goFC.GetParamValue("PrintOrderNoCustID", mvPrintOrderNoCustID) Then
            mvPrintOrderNoCustID = ""
        Else
            mvPrintOrderNoCustID = UCase(mvPrintOrderNoCustID)
        End If

        If Not goFC.GetParamValue("InvPrintPoint", mvInvPrintPoint) Then
            mvInvPrintPoint = "" '全部:A,零售:B 2017.11
        Else
            mvInvPrintPoint = UCase(mvInvPrintPoint)
        End If

        ' There is no Else branch, so a missing KPSortByType leaves mvSortByType unchanged instead
        ' of resetting it.
        If goFC.GetParamValue("KPSortByType", mvSortByType) Then
            mvSortByType = UCase(mvSortByType)
        End If

        If Not goFC.GetParamValue("PrintTakeOutNo", mvPrintTakeOutNo) Then
            mvPrintTakeOutNo = "N"
        Else
            mvPrintTakeOutNo = UCase(mvPrintTakeOutNo)
        End If

        If Not goFC.GetParamValue("PrintCheckLogo", mvPrintCheckLogo) Then
            mvPrintCheckLogo = "N"
        Else
            mvPrintCheckLogo = UCase(mvPrintCheckLogo)
        End If

        If Not goFC.GetParamValue("PrintCheckNoFreeAmt", mvPrintCheckNoFreeAmt) Then
            mvPrintCheckNoFreeAmt = "N"
        Else
            mvPrintCheckNoFreeAmt = UCase(mvPrintCheckNoFreeAmt)
        End If

        If Not goFC.GetParamValue("PrintCheckNTAmt", mvPrintCheckNTAmt) Then
            mvPrintCheckNTAmt = "N"
        Else
            mvPrintCheckNTAmt = UCase(mvPrintCheckNTAmt)
        End If

        If Not goFC.GetParamValue("PrintCheckBarCode", mvPrintCheckBarCode) Then
            mvPrintCheckBarCode = ""
        Else
            mvPrintCheckBarCode = UCase(mvPrintCheckBarCode)
        End If

        If Not goFC.GetParamValue("PrintCheckNoTblName", mvPrintCheckNoTblName) Then
            mvPrintCheckNoTblName = "N"
        Else
            mvPrintCheckNoTblName = UCase(mvPrintCheckNoTblName)
        End If

        If Not goFC.GetParamValue("PrintCheckNoCheckNo", mvPrintCheckNoCheckNo) Then
            mvPrintCheckNoCheckNo = "N"
        Else
            mvPrintCheckNoCheckNo = UCase(mvPrintCheckNoCheckNo)
        End If

        If Not goFC.GetParamValue("PrintOrderAddBox", mvPrintOrderAddBox) Then
            mvPrintOrderAddBox = ""
        Else
            mvPrintOrderAddBox = UCase(mvPrintOrderAddBox)
        End If

        ' The three font sizes below convert the text through ValFS and, unlike the KP list and
        ' pack sizes, apply no lower-bound check afterwards.
        If Not goFC.GetParamValue("PrintCheckFontSize", strVal) Then
            miPrintCheckFontSize = 13
        Else
            miPrintCheckFontSize = ValFS(strVal)
        End If

        If Not goFC.GetParamValue("PrintOrderFontSize", strVal) Then
            miPrintOrderFontSize = 13
        Else
            miPrintOrderFontSize = ValFS(strVal)
        End If

        If Not goFC.GetParamValue("PrintOrderFontSizeH", strVal) Then
            miPrintOrderFontSizeH = 15
        Else
            miPrintOrderFontSizeH = ValFS(strVal)
        End If

        If Not goFC.GetParamValue("PrintOrderAddLine", mvPrintOrderAddLine) Then
            mvPrintOrderAddLine = "N"
        Else
            mvPrintOrderAddLine = UCase(mvPrintOrderAddLine)
        End If

        If Not goFC.GetParamValue("PrintOrderNoTime", mvPrintOrderNoTime) Then
            mvPrintOrderNoTime = "N" 'Default is N
        Else
            mvPrintOrderNoTime = UCase(mvPrintOrderNoTime)
        End If

        ' This flag and the next three are trimmed before upper-casing, so " y " becomes "Y"; the
        ' other flags are only upper-cased.
        If Not goFC.GetParamValue("PrintCheckINV", mvPrintCheckINV) Then
            mvPrintCheckINV = "N" 'Default is N
        Else
            mvPrintCheckINV = UCase(Trim(mvPrintCheckINV))
        End If

        If Not goFC.GetParamValue("PrintCheckENG", mvPrintCheckENG) Then
            mvPrintCheckENG = "N" 'Default is N
        Else
            mvPrintCheckENG = UCase(Trim(mvPrintCheckENG))
        End If

        If Not goFC.GetParamValue("PrintNoSeqNo", msPrintNoSeqNo) Then
            msPrintNoSeqNo = "N" 'Default is N
        Else
            msPrintNoSeqNo = UCase(Trim(msPrintNoSeqNo))
        End If

        If Not goFC.GetParamValue("KPAlertQty", msKPAlertQty) Then
            msKPAlertQty = "N" 'Default is N
        Else
            msKPAlertQty = UCase(Trim(msKPAlertQty))
        End If

        If Not goFC.GetParamValue("KPPrintESC", mvKPPrintESC) Then
            mvKPPrintESC = "N" 'Default is N
        Else
            mvKPPrintESC = UCase(mvKPPrintESC)
        End If

        If Not goFC.GetParamValue("KPNoTakeOut", mvKPNoTakeOut) Then
            mvKPNoTakeOut = "N" 'Default is N
        Else
            mvKPNoTakeOut = UCase(mvKPNoTakeOut)
        End If

        If Not goFC.GetParamValue("KPPrintMenuRemark", mvKPPrintMenuRemark) Then
            mvKPPrintMenuRemark = "N" 'Default is N
        Else
            mvKPPrintMenuRemark = UCase(mvKPPrintMenuRemark)
        End If

        If Not goFC.GetParamValue("KPChangeItemRed", mvKPChangeItemRed) Then
            mvKPChangeItemRed = "N" 'Default is N
        Else
            mvKPChangeItemRed = UCase(mvKPChangeItemRed)
        End If

        ' Because of Option Compare Text, a stored "y" also counts as "Y" here; any other value,
        ' or a missing key, gives "N".
        If GetSetting("BK3", "KP", "chkPrintKPortCust", "") = "Y" Then
            mvChkPrintKPortCust = "Y"
        Else
            mvChkPrintKPortCust = "N" 'Default N
        End If

        ' There is no fallback when the key is missing: ValFS receives the "" default.
        strVal = GetSetting("BK3", "KP", "lblKPortTopMargin", "")
        miKPortTopMargin = ValFS(strVal)

        If Not goFC.GetParamValue("KPListTopMargin", strVal) Then
            miKPListTopMargin = 0
        Else
            miKPListTopMargin = ValFS(strVal)
        End If

        ' These "AP7" registry values are kept raw, with "" when absent; only chkNoDeductDetail is
        ' upper-cased below.
        mvChkPrintCheck455Cut = GetSetting("AP7", "KP", "chkPrintCheck455Cut", "")
        mvChkNoServType = GetSetting("AP7", "KP", "NoServType", "")

        If Not goFC.GetParamValue("PrintOrderSort", mvChkOrderSort) Then
            mvChkOrderSort = "" '2017.10 TFD00303
        Else
            mvChkOrderSort = UCase(mvChkOrderSort)
        End If

        mvChkPrintKPremark = GetSetting("AP7", "KP", "chkPrintKPremark", "")
        mvChkNoDeductDetail = GetSetting("AP7", "KP", "chkNoDeductDetail", "")
        mvChkNoDeductDetail = UCase(mvChkNoDeductDetail)

        If Not goFC.GetParamValue("PrintCheckHRemark", msPrintCheckHRemark) Then
            msPrintCheckHRemark = "N"
        Else
            msPrintCheckHRemark = UCase(msPrintCheckHRemark)
        End If

        If Not goFC.GetParamValue("PrintCheckItemRemark", msPrintCheckItemRemark) Then
            msPrintCheckItemRemark = "N"
        Else
            msPrintCheckItemRemark = UCase(msPrintCheckItemRemark)
        End If
        If Not goFC.GetParamValue("PrintPackRemark1", mvPrintPackRemark1) Then
            mvPrintPackRemark1 = ""
        End If

        If Not goFC.GetParamValue("PrintPackRemark2", mvPrintPackRemark2) Then
            mvPrintPackRemark2 = ""
        End If
        If Not goFC.GetParamValue("SlipRemark", mvSlipRemark) Then
            mvSlipRemark = ""
        End If
        If Not goFC.GetParamValue("SlipRemark1", mvSlipRemark1) Then
            mvSlipRemark1 = ""
        End If
        If Not goFC.GetParamValue("SlipRemark2", mvSlipRemark2) Then
            mvSlipRemark2 = ""
        End If
        If Not goFC.GetParamValue("SlipRemark3", mvSlipRemark3) Then
            mvSlipRemark3 = ""
        End If
        If Not goFC.GetParamValue("SlipRemark4", mvSlipRemark4) Then
            mvSlipRemark4 = ""
        End If

        ' The top margin for orders is reset to 0 on every call.
        mvTopMarginOrder = 0

        mvChkLPTRemarkDW = GetSetting("AP7", "KP", "chkLPTRemarkDW", "")

        mvTaxCap = GetSetting("AP7", "KP", "TaxCap", "")

        ' An empty or missing TaxCap key is replaced by a fixed default caption.
        If mvTaxCap = "" Then mvTaxCap = "代小加計"

        If Not goFC.GetParamValue("CalcService", mvCalcService) Then
            mvCalcService = "N"
        Else
            mvCalcService = UCase(mvCalcService)
        End If

        ' The service rate stays as text, percent sign included, and is not upper-cased.
        If Not goFC.GetParamValue("Servicerate", mvServiceRate) Then
            mvServiceRate = "10%"
        End If

        If Not goFC.GetParamValue("PrintCheckVipName", msPrintCheckVipName) Then
            msPrintCheckVipName = ""
        Else
            msPrintCheckVipName = UCase(msPrintCheckVipName)
        End If

        If Not goFC.GetParamValue("PrintCheckInvNo", msPrintCheckInvNo) Then
            msPrintCheckInvNo = "N"
        Else
            msPrintCheckInvNo = UCase(msPrintCheckInvNo)
        End If

        If Not goFC.GetParamValue("PrintOrderListAll", msPrintOrderListAll) Then
            msPrintOrderListAll = ""
        Else
            msPrintOrderListAll = UCase(msPrintOrderListAll)
        End If

        If Not goFC.GetParamValue("PackSumKPTYPE", mvPackSumKPTYPE) Then
            mvPackSumKPTYPE = "N"
        Else
            mvPackSumKPTYPE = UCase(mvPackSumKPTYPE)
        End If

        If Not goFC.GetParamValue("TakeOutNS", mvTakeOutNS) Then
            mvTakeOutNS = "N"
        Else
            mvTakeOutNS = UCase(mvTakeOutNS)
        End If

        ' The left offset comes from the registry. A missing value becomes "90", Val converts it,
        ' and anything outside 0 to 300 is reset to 90. For example, "350" gives 90, while
        ' non-numeric text gives Val 0, which is in range and is kept.
        tmp = GetSetting("AP7", "TM", "TMXLT", "")
        If tmp = "" Then
            tmp = "90"
        End If

        mvXLT = Val(tmp)
        If mvXLT < 0 Or mvXLT > 300 Then
            mvXLT = 90
        End If

        If Not goFC.GetParamValue("PrintKListWithAmt", msPrintKListWithAmt) Then
            msPrintKListWithAmt = ""
        Else
            msPrintKListWithAmt = UCase(msPrintKListWithAmt)
        End If

        ' The default list font size depends on whether amounts are printed: 12 when
        ' PrintKListWithAmt is "Y", otherwise 13.
        If msPrintKListWithAmt = "Y" Then
            miKPListFontSize = 12
        Else
            miKPListFontSize = 13
        End If

        ' An explicit KPListFontSize overrides the default, but anything below 5 falls back to the
        ' same 12 or 13. For example, "3" gives 12 or 13, "16" gives 16, and non-numeric text
        ' gives 0, which also falls back.
        If goFC.GetParamValue("KPListFontSize", strVal) Then
            miKPListFontSize = Val(strVal)
            If miKPListFontSize < 5 Then
                If msPrintKListWithAmt = "Y" Then
                    miKPListFontSize = 12
                Else
                    miKPListFontSize = 13
                End If

            End If
        End If
        ' This must stay after the list font-size logic, because miKPListFontSize is passed as the
        ' second argument.
        gvKPFontSize = goFC.Param("KPFontSize", miKPListFontSize)

        ' MarginLeft uses mvXLT, so this block has to come after the clamp above.
        With vsp
            .PhysicalPage = True
            .Orientation = 0
            .TableBorder = 10
            .MarginLeft = mvXLT
            .Preview = False
            .AbortWindow = False
        End With

        ' PhysicalPage is True only while the With block sets orientation, border and left margin,
        ' and it ends False.
        vsp.PhysicalPage = False

        ' With the other three margins at zero, mvXLT is the only page offset applied to vsp.
        vsp.MarginRight = 0
        vsp.MarginTop = 0
        vsp.MarginBottom = 0

        If Not goFC.GetParamValue("PrintCheckChange", msPrintCheckChange) Then
            msPrintCheckChange = "N"
        Else
            msPrintCheckChange = UCase(msPrintCheckChange)
        End If

        If Not goFC.GetParamValue("HideTimeMark", mvHideTimeMark) Then
            mvHideTimeMark = "N"
        Else
            mvHideTimeMark = UCase(mvHideTimeMark)
        End If
        ' The global is copied from the already upper-cased field, so it must stay after the
        ' normalization above.
        gvHideTimeMark = mvHideTimeMark
        gvCustApp = goFC.Param("CustApp", "")

        If Not goFC.GetParamValue("PrintCheckNoTime", mvPrintCheckNoTime) Then
            mvPrintCheckNoTime = "N"
        Else
            mvPrintCheckNoTime = UCase(mvPrintCheckNoTime)
        End If

        If Not goFC.GetParamValue("PrintCheckNoNo", msPrintCheckNoNo) Then
            msPrintCheckNoNo = "N"
        Else
            msPrintCheckNoNo = UCase(msPrintCheckNoNo)
        End If

        If Not goFC.GetParamValue("PrintCheckEnterTime", mvPrintCheckEnterTime) Then
            mvPrintCheckEnterTime = "N"
        Else
            mvPrintCheckEnterTime = UCase(mvPrintCheckEnterTime)
        End If

        If Not goFC.GetParamValue("PrintOrderEnterTime", mvPrintOrderEnterTime) Then
            mvPrintOrderEnterTime = "N"
        Else
            mvPrintOrderEnterTime = UCase(mvPrintOrderEnterTime)
        End If

        If Not goFC.GetParamValue("PrintCheckCustName", mvPrintCheckCustName) Then
            mvPrintCheckCustName = "N"
        Else
            mvPrintCheckCustName = UCase(mvPrintCheckCustName)
        End If

        If Not goFC.GetParamValue("PrintCheckInvHead", msPrintCheckInvHead) Then
            msPrintCheckInvHead = "N" 'Default is N
        Else
            msPrintCheckInvHead = UCase(msPrintCheckInvHead)
        End If
        ' These globals come straight from goFC.Param with "" as the second argument. Only some
        ' are upper-cased; DeductAmtCap, InputCardType, CustCheckType and CalAmtMode keep their
        ' original case.
        gvDeductAmtCap = goFC.Param("DeductAmtCap", "")
        gvInputCardType = goFC.Param("InputCardType", "")
        gvCustCheckType = goFC.Param("CustCheckType", "")
        gvInputServID = UCase(goFC.Param("InputServID", ""))
        gvCalAmtMode = goFC.Param("CalAmtMode", "")
        gvHideCheckNo = UCase(goFC.Param("HideCheckNo", ""))
        gvKPPrintItemCode = UCase(goFC.Param("KPPrintItemCode", ""))
        gvKPPrintPrice = UCase(goFC.Param("KPPrintPrice", ""))
        gvKPSplitS1item = UCase(goFC.Param("KPSplitS1item", ""))
        gvKPSplitS2item = UCase(goFC.Param("KPSplitS2item", ""))

        ' The default of 14 is set before the read so that a missing parameter keeps it. Any ValFS
        ' result under 5, such as 0, is then reset to 14 as well.
        mvPrintPackFontSize = 14
        If goFC.GetParamValue("PrintPackFontSize", strVal) Then
            mvPrintPackFontSize = ValFS(strVal)
        End If
        If mvPrintPackFontSize < 5 Then
            mvPrintPackFontSize = 14
        End If

' Normal completion falls through to here; error handling is switched to Resume Next before
' exiting.
ExitHandler:
        On Error Resume Next
        Exit Sub
' ErrorProc is given the routine tag. Resume Next then returns to the statement after the one that
' failed, so the remaining options still load.
ErrorHandler:
        ErrorProc("frmTM88_initForm")
        Resume Next
    End Sub

End Class
