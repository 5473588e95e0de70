Option Compare Text

Partial Public Class CClientHandle
    Implements IDisposable

    ''' <summary>
    ''' Prints a kitchen slip for table pvOrderPID. It lists the OrderI rows in pvRNo that are
    ''' routed to pvKPort and have no OPDate. When mvPrintKListENG (set from PrintKListENG in
    ''' RunHandle) is Y, the English layout in PrintFire_ENG is printed instead and this layout is
    ''' skipped.
    ''' </summary>
    Private Sub PrintFire_MO(pvKPort, pvOrderPID, pvRNo, pvPrinter)
        On Error GoTo ErrorHandler
        If mvPrintKListENG = "Y" Then PrintFire_ENG(pvKPort, pvOrderPID, pvRNo, pvPrinter) : GoTo [ReTurn]

        Dim lvSQL As String

        ' Printing happens only when the named printer is installed. Otherwise the printer name is
        ' logged and the sub returns before any document is started.
        If mSlip.IsPrinterInstalled(pvPrinter) = True Then
            mSlip.vsp.Device = pvPrinter
        Else
            vMsg = "PrintFire出單機未安裝:" & pvPrinter
            WriteLog(vMsg, msLogFile)
            GoTo [ReTurn]
        End If

        With mSlip.vsp
            .DocName = "催菜單"
            .StartDoc()
            .FontName = "Arial"
            .FontBold = False
            .TextColor = System.Drawing.Color.Red
            .FontName = "8 cpi (RED)"
            .FontSize = 12
            ' The red caption comes from msKPFireCap, which RunHandle derives from the KPFire
            ' parameter. It can be the localized default, "Fire", or any custom text.
            .Paragraph = "<< " & msKPFireCap & " >>"
            .LineSpacing = 110
            .SpaceBefore = 50
            .Paragraph = "."
            .FontName = "新細明體"

            .Paragraph = " 桌 號: " & pvOrderPID
            .Paragraph = " 時 間: " & Format(Now(), "MM/dd  HH:mm:ss")
            .Paragraph = " 人 員: MO"

            ' A rule is drawn from MarginLeft+50 to MarginLeft+3600 with 100 units of space above
            ' and below it. The item lines after it print at size 16.
            .CurrentY = .CurrentY + 100
            .DrawLine(.MarginLeft + 50, .CurrentY, .MarginLeft + 3600, .CurrentY)
            .CurrentY = .CurrentY + 100
            .FontSize = 16

            ' pvRNo is inserted into the IN list as given, so callers must pass a ready
            ' comma-separated list of row numbers. Only pvKPort is quoted, through QuotStr.
            lvSQL = "Select * From OrderI "
            lvSQL += " Where OPDate is null"
            lvSQL += "   And RNo in ( " & pvRNo & " ) "
            lvSQL += "   And KPort = " & QuotStr(pvKPort, False)

            Dim rs1 As ADODB.Recordset
            Dim lvS As Object
            Dim lvQty, lvR As String
            rs1 = mCnt.Execute(lvSQL)
            ' When no pending rows match, the case is only logged with the SQL text, and nothing
            ' after the header is printed.
            If rs1.EOF Then
                vMsg = "PrintFire_MO錯誤:" & lvSQL
                WriteLog(vMsg, msLogFile)
            Else
                Dim lvPrtCnt As Integer
                Do While Not rs1.EOF
                    lvS = rs1!ItemName & ""
                    lvQty = rs1!Qty & ""
                    ' The quantity passes through ValFS and Convert.ToInt32, so a stored 2.00
                    ' prints as "X 2".
                    lvPrtCnt = Convert.ToInt32(ValFS(lvQty))
                    lvQty = lvPrtCnt & ""
                    lvR = rs1!Remark & ""

                    ' Each item prints as "  ** name X qty  remark". A null name or remark becomes
                    ' empty text through the & "" concatenation.
                    lvS = "  ** " & lvS & " X " & lvQty & "  " & lvR
                    .Paragraph = lvS

                    rs1.MoveNext()
                Loop

                .CurrentY = .CurrentY + 50
                .DrawLine(.MarginLeft + 50, .CurrentY, .MarginLeft + 3600, .CurrentY)

                .CurrentY = .CurrentY + 300
                ' The table number is repeated as a footer. Then the control font and CtlText are
                ' sent, and the color is reset to black before EndDoc.
                .Paragraph = "      ...<< " & pvOrderPID & " >>..."
                .FontName = "control"
                .CtlText = "C"
                .TextColor = System.Drawing.Color.Black
                .EndDoc()
            End If
        End With
[ReTurn]:
        On Error Resume Next
        Exit Sub
' Runtime errors are logged through ErrorSave and leave through [ReTurn], so callers never see an
' exception.
ErrorHandler:
        ErrorSave("CClientHandle_PrintFire", "")
        GoTo [ReTurn]
        Resume Next
    End Sub

    ''' <summary>
    ''' Uses the same query, item lines, footer and error flow as PrintFire_MO, but with English
    ''' labels and Arial. It also logs the printer name when the printer is found. The time prints
    ''' as hh:mm, which is a 12-hour clock in .NET formatting.
    ''' </summary>
    Private Sub PrintFire_ENG(pvKPort, pvOrderPID, pvRNo, pvPrinter)
        On Error GoTo ErrorHandler
        Dim lvSQL As String
        Dim lvMsg As String

        If mSlip.IsPrinterInstalled(pvPrinter) = True Then
            mSlip.vsp.Device = pvPrinter
            lvMsg = "PrintFire_ENG :" & pvPrinter
            WriteLog(lvMsg, msLogFile)
        Else
            lvMsg = "PrintFire_ENG Printer Error:" & pvPrinter
            WriteLog(lvMsg, msLogFile)
            GoTo [ReTurn]
        End If

        With mSlip.vsp
            .DocName = "催菜單"
            .StartDoc()
            .FontName = "Arial"
            .FontBold = False
            .TextColor = System.Drawing.Color.Red
            .FontName = "8 cpi (RED)"
            .FontSize = 12
            .Paragraph = "<< " & msKPFireCap & " >>"
            .LineSpacing = 110
            .SpaceBefore = 50
            .Paragraph = "."
            .FontName = "Arial"
            .Paragraph = "Table: " & pvOrderPID
            .FontSize = 13
            .Paragraph = "Server: MO"
            .Paragraph = "Time: " & Format(Now(), "hh:mm")

            .CurrentY = .CurrentY + 100
            .DrawLine(.MarginLeft + 50, .CurrentY, .MarginLeft + 3600, .CurrentY)
            .CurrentY = .CurrentY + 100
            .FontSize = 16

            lvSQL = "Select * From OrderI "
            lvSQL += " Where OPDate is null"
            lvSQL += "   And RNo in ( " & pvRNo & " ) "
            lvSQL += "   And KPort = " & QuotStr(pvKPort, False)

            Dim rs1 As ADODB.Recordset
            Dim lvS As Object
            Dim lvQty, lvR As String
            rs1 = mCnt.Execute(lvSQL)
            If rs1.EOF Then
                vMsg = "PrintFire_MO錯誤:" & lvSQL
                WriteLog(vMsg, msLogFile)
            Else
                Dim lvPrtCnt As Integer
                Do While Not rs1.EOF
                    lvS = rs1!ItemName & ""
                    lvQty = rs1!Qty & ""
                    lvPrtCnt = Convert.ToInt32(ValFS(lvQty))
                    lvQty = lvPrtCnt & ""
                    lvR = rs1!Remark & ""

                    lvS = "  ** " & lvS & " X " & lvQty & "  " & lvR
                    .Paragraph = lvS

                    rs1.MoveNext()
                Loop

                .CurrentY = .CurrentY + 50
                .DrawLine(.MarginLeft + 50, .CurrentY, .MarginLeft + 3600, .CurrentY)

                .CurrentY = .CurrentY + 300
                .Paragraph = "      ...<< " & pvOrderPID & " >>..."
                .FontName = "control"
                .CtlText = "C"
                .TextColor = System.Drawing.Color.Black
                .EndDoc()
            End If
        End With
[ReTurn]:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorSave("LorraTix_PrintFire_ENG", "")
        GoTo [ReTurn]
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs a SELECT and packs the whole result into one text reply. The reply is the header psAPID
    ''' &amp; "SELECT00000000", then the tab-separated field names ending in ";", then an optional
    ''' "DBType_" row ending in ";", then the data rows joined by ";", then ";RECORD_n". For two
    ''' columns and one row:
    ''' APIDSELECT00000000Name&lt;tab&gt;Qty;DBType_C&lt;tab&gt;N;Tea&lt;tab&gt;2;RECORD_1. Error
    ''' replies use psCmdType with status 06 or 99 in place of the header.
    ''' </summary>
    Private Function MsgSelect(ByVal psAPID As String, ByVal psCmdType As String, _
                         ByVal psCmdVer As String, ByVal psCmd As String, ByVal ParamArray pvArgs() As Object) As String
        Dim lvRSH As ADODB.Recordset
        Dim lvAOrgClose As Boolean
        Dim lvCnt As ADODB.Connection
        Dim lvRecordCnt As Long = 0
        Dim lvFields As Integer = 0
        Dim lvRet As String = ""
        Dim lvValue As String
        Dim lvDT As ADODB.DataTypeEnum

        '--------- 開始Select回傳MSG------
        lvCnt = Nothing
        lvAOrgClose = False
        Try

            ' A command version ending in 4 runs on a separate connection opened from
            ' msCntStrMenu. Any other version uses the shared mCnt. Only a connection opened here
            ' is closed later; mCnt is never closed by this function.
            If Right(psCmdVer, 1) = "4" Then
                If msCntStrMenu <> "" Then
                    If ConnectADO(msCntStrMenu, lvCnt, 7) = False Then
                        WriteLog(msThreadID & "=>Connect DB Fail !!", msLogFile)
                        MsgSelect = psAPID & psCmdType & "06000000" & _T("連接權限資料庫失敗", "")
                        Exit Function
                    End If
                Else
                    MsgSelect = psAPID & psCmdType & "06000000" & _T("未設定權限資料庫連接字串", "")
                    Exit Function
                End If
            Else
                lvCnt = mCnt
            End If
            ' With no extra arguments the text is executed directly. Otherwise it goes through
            ' CmdExecute with pvArgs.
            If pvArgs.Length = 0 Then lvRSH = lvCnt.Execute(psCmd, lvRecordCnt) Else lvRSH = CmdExecute(lvCnt, psCmd, pvArgs)

            ' A version starting with 1, such as "14", wraps every value in QuotStr and drops the
            ' DBType_ row.
            If Left(psCmdVer, 1) = "1" Then lvAOrgClose = True   '2009.04.06
            ' The count is reset before the header is built, so the header always shows 000000.
            ' The real row count only appears in the trailing RECORD_ part.
            lvRecordCnt = 0

            '---------RECORD COUNT
            lvRet = psAPID & "SELECT00" & Format(lvRecordCnt, "000000")

            ' An empty result returns only the header, with no field names or type row, after
            ' closing any connection opened here.
            If lvRSH.EOF Then
                If Not lvCnt Is mCnt Then lvCnt.Close()
                Return lvRet
            End If

        Catch ex As Exception
            ' If the connection or the query fails, the error is logged and a 99 status reply is
            ' returned that echoes the command text.
            WriteErr(ex, msThreadID & ":MsgSelect_ExecuteCMD", msErrFile)
            If Not lvCnt Is mCnt And Not lvCnt Is Nothing Then lvCnt.Close()
            Return psAPID & psCmdType & "99000000" & _T("無法執行:", "") & psCmd
        End Try

        '----FIELD NAME---v2
        Try
            ' Each section below has its own Try. If one section fails, it is logged and the reply
            ' is still built from what was added so far.
            For lvFields = 0 To lvRSH.Fields.Count - 1
                If lvFields > 0 Then lvRet = lvRet & vbTab
                lvRet = lvRet & lvRSH.Fields(lvFields).Name
            Next
            lvRet = lvRet & ";"
        Catch ex As Exception
            WriteErr(ex, msThreadID & ":MsgSelect_AddFieldName", msErrFile)
        End Try

        '----DataType
        Try
            ' The type row is skipped for version "00" and for versions starting with 1. It gives
            ' one letter per column: D for date and time types, C for character types, and N for
            ' every other type.
            If psCmdVer <> "00" And lvAOrgClose = False Then
                lvRet = lvRet & "DBType_"
                For lvFields = 0 To lvRSH.Fields.Count - 1
                    lvDT = lvRSH.Fields(lvFields).Type
                    If lvFields <> 0 Then lvRet = lvRet & vbTab
                    Select Case lvDT
                        Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, _
                             ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp
                            lvRet = lvRet & "D"
                        Case ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adLongVarChar, _
                             ADODB.DataTypeEnum.adLongVarWChar, ADODB.DataTypeEnum.adChar, _
                             ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarWChar, _
                             ADODB.DataTypeEnum.adVarChar
                            lvRet = lvRet & "C"
                        Case Else
                            lvRet = lvRet & "N"
                    End Select
                Next
                lvRet = lvRet & ";"
            End If
        Catch ex As Exception
            WriteErr(ex, msThreadID & ":MsgSelect_AddFieldType", msErrFile)
        End Try

        '----- BODY
        Try
            ' Rows are built field by field. The loop counts rows as it goes, so RECORD_n matches
            ' the number of rows actually appended, even if an error stops the loop early.
            Do While Not lvRSH.EOF
                lvRecordCnt = lvRecordCnt + 1
                If lvRecordCnt > 1 Then lvRet = lvRet & ";"
                For lvFields = 0 To lvRSH.Fields.Count - 1
                    lvValue = Trim(lvRSH.Fields(lvFields).Value & "")
                    lvDT = lvRSH.Fields(lvFields).Type
                    Select Case lvDT
                        Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, _
                             ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp
                            ' A date value longer than 10 characters is reformatted as yyyy/MM/dd
                            ' HH:mm:ss. A shorter value becomes yyyy/MM/dd, except that an
                            ' adDBTime value such as 12:30:00 is kept as it is. Null dates stay
                            ' empty.
                            If Len(lvValue) > 10 Then
                                lvValue = Format(CVDate(lvValue), "yyyy/MM/dd HH:mm:ss")
                            Else
                                If lvValue = "" Then
                                    lvValue = ""
                                ElseIf lvDT <> ADODB.DataTypeEnum.adDBTime Then
                                    lvValue = Format(CVDate(lvValue), "yyyy/MM/dd")
                                End If
                            End If
                        ' Null numbers become "0", and whole values lose their decimals. For
                        ' example, "3.00" has Int 3 and Val 3, so it becomes "3", while "2.5"
                        ' stays "2.5".
                        Case ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adDouble, _
                        ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adCurrency
                            If lvValue = "" Then lvValue = "0"
                            If Int(lvValue) = Val(lvValue) Then lvValue = Int(lvValue) & ""
                    End Select
                    If lvAOrgClose = True Then lvValue = QuotStr(lvValue, False)
                    If lvFields > 0 Then lvRet = lvRet & vbTab
                    lvRet = lvRet & lvValue
                Next
                lvRSH.MoveNext()
            Loop
        Catch ex As Exception
            WriteErr(ex, msThreadID & ":MsgSelect_AddRecordLoop", msErrFile)
        End Try

        ' Any connection opened for a version ending in 4 is closed here, after the trailer is
        ' appended.
        lvRet = lvRet & ";RECORD_" & lvRecordCnt
        If Not lvCnt Is mCnt And Not lvCnt Is Nothing Then lvCnt.Close()
        Return lvRet
    End Function

End Class
