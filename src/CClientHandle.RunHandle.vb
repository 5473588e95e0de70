Option Compare Text

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports ADODB

Partial Public Class CClientHandle : Implements IDisposable

    ''' <summary>
    ''' These settings are read from the PARAM section of the INI file in the constructor. Each one
    ''' stays empty when its key is missing.
    ''' </summary>
    Private msNoFixItemNote As String = ""
    Private msPORDER_SourceID As String = ""
    Private msPORDER_ShipTerm As String = ""
    Private msPOrder As String = ""
    Private msPOADDCUST As String = ""
    ''' <summary>
    ''' Maps the key produced by HexDump in ConvJP2BIG5 to the replacement character loaded by
    ''' InitJPCode2. When the map is empty, conversion is skipped.
    ''' </summary>
    Private mUnicodeMap As New Dictionary(Of String, String)


    ''' <summary>
    ''' Handles CSBELL by inserting one CALLBELL row and replying with status 00. Any runtime error
    ''' jumps to EndSub, which logs the raw command, and the reply carries status 99.
    ''' </summary>
    Private Function MsgCSBELL(ByVal psAPID As String, _
                               ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String) As String
        On Error GoTo EndSub
        Dim sTemp1 As String()
        Dim sSql As String, sToday As String
        Dim sRtn As String = "", sTbName As String, sCallDscp As String, sCallType As String
        Dim sPOSID As String = ""
        Dim sMsgCSBELL As String = ""

        ' The payload is tab-separated: table name, then an optional description, then an optional
        ' call type. Fields that are absent are left unassigned.
        sTemp1 = Split(psCmd, vbTab)
        sTbName = sTemp1(0)
        If sTemp1.Length > 1 Then
            sCallDscp = sTemp1(1)
        End If
        If sTemp1.Length > 2 Then
            sCallType = sTemp1(2)
        End If
        sPOSID = ""
        ' CallDate holds today's date as yyyy-MM-dd text. FileDate uses the server clock through
        ' getDate(), which is a SQL Server function. POSID and DoFlag are stored as quoted empty
        ' values.
        sToday = Format(Date.Today, "yyyy-MM-dd")
        sSql = "INSERT INTO CALLBELL (CallDate, TblName, CallDscp, CallType, POSID, DoFlag, FileDate) "
        sSql &= " VALUES ( " & QuotStr(sToday, False)
        sSql &= " , " & QuotStr(sTbName, False)
        sSql &= " , " & QuotStr(sCallDscp, False)
        sSql &= " , " & QuotStr(sCallType, False)
        sSql &= " , " & QuotStr(sPOSID, False)
        sSql &= " , " & QuotStr("", False)
        sSql &= " ,  getDate() )"

        mCnt.Execute(sSql)


        sMsgCSBELL = psAPID & psCmdType & "00000000"

        Return sMsgCSBELL
ResumeLabel:
        On Error Resume Next


        ' sRtn is never filled, so the error reply carries only the 99 status after APID and
        ' command type.
        sMsgCSBELL = psAPID & psCmdType & "99000000" & sRtn
        MsgCSBELL = sMsgCSBELL
        Exit Function
EndSub:
        Call ErrorSave("MsgCSBELL", "")
        Call WriteLog(psCmd, msLogFile)

        GoTo ResumeLabel
        Resume Next
    End Function

    ''' <summary>
    ''' Loads the character substitution table from JPUnicode.txt in the application folder. It runs
    ''' only when JP2BIG5 is Y.
    ''' </summary>
    Private Sub InitJPCode2()
        '把日文造字的Unicde Major轉為CP950

        On Error GoTo EndSub

        Dim sFileName As String, sTemp As String, sMsg As String
        Dim sTemp1() As String, sB5 As String
        Dim oSR As StreamReader
        Dim oUni As System.Text.UnicodeEncoding

        Dim bytes() As Byte

        mUnicodeMap.Clear()

        sFileName = App.Path & "\JPUnicode.txt"

        If FileExists(sFileName) = False Then
            sMsg = _T("請安裝日文轉換字碼表", "")
            Call WriteLog(msThreadID & "=> " & sMsg, msLogFile)
            Exit Sub
        End If

        oSR = New StreamReader(sFileName)
        oUni = New System.Text.UnicodeEncoding
        Do While oSR.EndOfStream = False
            sTemp = oSR.ReadLine
            If sTemp = "" Then
                Continue Do
            End If
            sTemp1 = Split(sTemp, ",")

            ' Blank lines and lines with fewer than three comma-separated columns are skipped. The
            ' third column becomes the map key.
            If UBound(sTemp1) < 2 Then
                Continue Do
            End If
            '取出UniCode Major
            ReDim bytes(1)
            ' The second column is read as four hex digits, which become two bytes.
            ' UnicodeEncoding is little-endian, so "ABCD" yields bytes AB, CD and the character
            ' U+CDAB.
            bytes(0) = Convert.ToByte(ValFS("&H" & LeftFS(sTemp1(1), 2)))
            bytes(1) = Convert.ToByte(ValFS("&H" & RightFS(sTemp1(1), 2)))
            sB5 = oUni.GetString(bytes)

            ' Dictionary.Add throws on a repeated key. A duplicate line therefore ends loading
            ' through EndSub, which clears the map and turns conversion off.
            mUnicodeMap.Add(sTemp1(2), sB5)
        Loop
        oSR.Close()

        sMsg = _T("日文造字轉碼表載入OK", "")
        Call WriteLog(msThreadID & "=> " & sMsg, msLogFile)
ResumeLabel:
        On Error Resume Next
        If Not oSR Is Nothing Then oSR.Close()

        Exit Sub
EndSub:
        Call ErrorProc("InitJPCode2")
        mUnicodeMap.Clear()
        GoTo ResumeLabel
        Resume Next

    End Sub

    ''' <summary>
    ''' Replaces each character whose HexDump key (first five characters) is in mUnicodeMap with its
    ''' mapped character. Unmapped characters are copied unchanged.
    ''' </summary>
    Private Function ConvJP2BIG5(ByVal psUniStr As String) As String
        '把日文造字的Unicde Major轉為CP950

        On Error GoTo EndSub

        Dim sTemp As String, sAll As String = "", i As Integer, sLast As String, sMph As String

        ' The input is the default result. An empty map, an empty string or any runtime error
        ' returns the original text, because the converted text is assigned only after the loop
        ' completes.
        ConvJP2BIG5 = psUniStr

        If mUnicodeMap.Count = 0 Then
            Exit Function
        End If
        If psUniStr.Length = 0 Then
            Exit Function
        End If
        sAll = ""
        For i = 1 To psUniStr.Length
            sTemp = Mid(psUniStr, i, 1)
            sLast = HexDump(sTemp, 10)
            sLast = Mid(sLast, 1, 5)
            If mUnicodeMap.ContainsKey(sLast) = False Then
                sAll = sAll & sTemp
                Continue For
            End If
            sMph = mUnicodeMap(sLast)
            sAll = sAll & sMph
        Next

        ConvJP2BIG5 = sAll
ResumeLabel:
        On Error Resume Next

        Exit Function
EndSub:
        Call ErrorProc("ConvJP2BIG5")
        GoTo ResumeLabel
        Resume Next

    End Function

    ''' <summary>
    ''' Stores the shared listener, the handler ID and the connection strings. It builds per-handler
    ''' log and error file names from the startup path and thread ID, then caches the INI options
    ''' used by the message handlers. No database work happens here; RunHandle connects later.
    ''' </summary>
    Sub New(ByVal psockServer As TcpListener, piPortNo As Integer, psID As String, _
            psCntStr As String, psCntStrMenu As String, psUTF8MODE As String)

        Dim sMsg As String, sTemp As String
        Dim sHoldOrder As String
        miPortNo = piPortNo
        sockServer = psockServer
        msThreadID = psID
        msCntStr = psCntStr
        msUTF8MODE = psUTF8MODE
        sTemp = System.Windows.Forms.Application.StartupPath
        msLogFile = sTemp & "\" & msThreadID & "_Log.txt"
        msErrFile = sTemp & "\" & msThreadID & "_Err.txt"

        msCntStrMenu = psCntStrMenu

        Call ClearFile(msLogFile, 512)
        Call ClearFile(msErrFile, 512)

        Dim sValue As String = ""

        msJP2BIG5 = getIni(gINIFile, "PARAM", "JP2BIG5")
        sMsg = "JP2BIG5=" & msJP2BIG5
        Call WriteLog(msThreadID & "=> " & sMsg, msLogFile)
        msNoFixItemNote = getIni(gINIFile, "PARAM", "NoFixItemNote")
        sMsg = "NoFixItemNote=" & msNoFixItemNote
        Call WriteLog(msThreadID & "=> " & sMsg, msLogFile)

        msPOrder = getIni(gINIFile, "PARAM", "POrder")
        sMsg = "POrder=" & msPOrder

        Call WriteLog(msThreadID & "=> " & sMsg, msLogFile)
        msPOADDCUST = getIni(gINIFile, "PARAM", "POADDCUST")
        sMsg = "POADDCUST=" & msPOADDCUST

        Call WriteLog(msThreadID & "=> " & sMsg, msLogFile)

        ' Under Option Compare Text this test ignores case, so "y" also loads the substitution
        ' table.
        If msJP2BIG5 = "Y" Then
            Call InitJPCode2()
        End If

        ' HoldOrder becomes a Boolean that is True only for Y, in any case.
        sHoldOrder = getIni(gINIFile, "PARAM", "HoldOrder")
        If sHoldOrder.ToUpper = "Y" Then
            mbHoldOrder = True
        Else
            mbHoldOrder = False
        End If

        msNoUpdCust = getIni(gINIFile, "PARAM", "NoUpdCust")
        If msNoUpdCust = "" Then
            msNoUpdCust = ""
        Else
            msNoUpdCust = UCase(msNoUpdCust)
        End If

        msPassCodeCheck = getIni(gINIFile, "PARAM", "PassCodeCheck")
        If msPassCodeCheck = "" Then
            msPassCodeCheck = ""
        Else
            msPassCodeCheck = UCase(msPassCodeCheck)
        End If

        msKPCheck = getIni(gINIFile, "PARAM", "KPCheck")
        If msKPCheck = "" Then
            msKPCheck = ""
        Else
            msKPCheck = UCase(msKPCheck)
        End If

        ' OpenTableCheck defaults to N when blank. The other check flags stay empty when blank and
        ' are upper-cased when set.
        msOpenTableCheck = getIni(gINIFile, "PARAM", "OpenTableCheck")
        If msOpenTableCheck = "" Then
            msOpenTableCheck = "N"
        Else
            msOpenTableCheck = UCase(msOpenTableCheck)
        End If

        msPrintPO = getIni(gINIFile, "PARAM", "PrintPO")
        If msPrintPO = "" Then
        Else
            msPrintPO = UCase(msPrintPO)
        End If

        mvAMOFix = ""
        msCustCode = getIni(gINIFile, "PARAM", "CustCode")
        If msCustCode = "" Then
        Else
            msCustCode = UCase(msCustCode)
        End If

        msPORDER_SourceID = getIni(gINIFile, "PARAM", "PORDER_SourceID")
        msPORDER_ShipTerm = getIni(gINIFile, "PARAM", "PORDER_ShipTerm")

        ' ReturnOrderTime keeps its field default of 5 unless the INI key is set. Val turns
        ' non-numeric text into 0.
        sTemp = getIni(gINIFile, "PARAM", "ReturnOrderTime")
        If sTemp = "" Then
        Else
            miReturnOrderTime = Val(sTemp)
        End If

        sValue = getIni(gINIFile, "PARAM", "MaxOrderTime")
        If sValue = "" Then
        Else
            miMaxOrderTime = Val(sValue)
        End If

        sValue = getIni(gINIFile, "PARAM", "SingleCMD")
        If sValue = "" Then
        Else
            msSingleCMD = UCase(sValue)
        End If

        mvGetCtrlFlag = getIni(gINIFile, "PARAM", "GetCtrlFlag")
        mvGetCtrlFlag = UCase(Trim(mvGetCtrlFlag))

        ' A blank TCPPWD falls back to a built-in default value.
        sValue = getIni(gINIFile, "PARAM", "TCPPWD")
        If sValue = "" Then
            msTCPPWD = "1111"
        Else
            msTCPPWD = sValue
        End If

    End Sub
#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The client socket is closed only on an explicit Dispose. The database connection is
        ' closed on every first call, and its errors are swallowed. Because disposedValue is set,
        ' RunHandle stops before its next accept.
        If Not Me.disposedValue Then
            If disposing Then
                If IsNothing(sockClient) = False Then
                    sockClient.Close()
                End If
            End If
            Try
                mCnt.Close()
                mCnt = Nothing
            Catch ex As Exception

            End Try
        End If
        Me.disposedValue = True
    End Sub

    ' 加入這個程式碼的目的在正確實作可處置的模式。    
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 請勿變更這個程式碼。請將清除程式碼放入上面的 Dispose(disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Class Param"
    ''' <summary>
    ''' msSingleCMD set to Y makes RunHandle close each connection after one command and use
    ''' 5-second read and write timeouts.
    ''' </summary>
    Private msSingleSEQ As String = ""
    Private msSingleCMD As String = ""
    Private mvAMOFix As String = ""
    Private mvGetCtrlFlag As String = "", msUTF8MODE As String
    Private miReturnOrderTime As Integer = 5
    Private msCustAPP As String = ""
    ''' <summary>
    ''' msKPFireCap is the caption printed at the top of the kitchen slips.
    ''' </summary>
    Private msKPFireCap As String = "", msPassCodeCheck As String, msNoUpdCust As String
    Private mvKPbyArea As String = "", msTCPPWD As String = ""
    ''' <summary>
    ''' mSlip supplies the printer check and the vsp document object used by the PrintFire routines.
    ''' </summary>
    Private mSlip As New frmTM88

#End Region

    ''' <summary>
    ''' Runs the handler thread. It connects to the database and loads its parameters once, then
    ''' loops forever. Each pass accepts one client on the shared listener, reads messages ended by
    ''' byte 3, dispatches each one by its six-character command type, and replies through
    ''' SendMessage. The loop ends only after Dispose.
    ''' </summary>
    Public Sub RunHandle()
        Dim sTemp1 As String, sTemp As String
        Dim bReturnData(1024) As Byte  '接收字角

        Dim pStream As NetworkStream

        Dim bytes As Byte()
        Dim iDataLength As Integer = 0
        Dim sClientIP As String = ""
        Dim nBytes As Integer
        Dim iPending As Integer = 0

        Try
            If msUTF8MODE = "Y" Then
                Call WriteLog(msThreadID & "-UTF8", msLogFile)
            Else
                Call WriteLog(msThreadID & "-ANSI", msLogFile)
            End If


            ' If the database cannot be reached, the handler logs the failure and exits without
            ' ever accepting clients.
            If ConnectADO(msCntStr, mCnt, 7) = False Then
                Call WriteLog(msThreadID & "=>Connect DB Fail!", msLogFile)
                Exit Sub
            Else
                Call WriteLog(msThreadID & "=>Connect DB OK.", msLogFile)
            End If
            moFC = New FitsConnection(mCnt, msCntStr)
            Call SetDBType(msCntStr)

            ' PrintKListENG, SingleSEQ and KPbyArea come from the database through GetParamValue.
            ' Each is upper-cased and defaults to N when it cannot be read.
            If GetParamValue("PrintKListENG", mvPrintKListENG, mCnt) = False Then
                mvPrintKListENG = "N"
            Else
                mvPrintKListENG = UCase(mvPrintKListENG)
            End If
            If GetParamValue("SingleSEQ", msSingleSEQ, mCnt) = False Then
                msSingleSEQ = "N"
            Else
                msSingleSEQ = UCase(msSingleSEQ)
            End If

            If GetParamValue("KPbyArea", mvKPbyArea, mCnt) = False Then
                mvKPbyArea = "N"
            Else
                mvKPbyArea = UCase(mvKPbyArea)
            End If

            msCustAPP = moFC.Param("CustApp", "")

            Dim sKPFire As String

            ' KPFire blank or N gives the localized caption, and Y gives "Fire". Any other value,
            ' such as "RUSH", is printed as written.
            sKPFire = UCase(moFC.Param("KPFire", "N"))
            Select Case sKPFire
                Case "", "N"
                    msKPFireCap = _T("上菜", "")
                Case "Y"
                    msKPFireCap = "Fire"
                Case Else
                    msKPFireCap = sKPFire
            End Select

        Catch ex As Exception
            Call WriteErr(ex, msThreadID & ":RunHandle_Init", msErrFile)
        End Try

        While True
            Dim sEchoMsg As String

            Try
                If disposedValue Then
                    Return
                End If

                ' Handlers sharing one listener take turns on AcceptTcpClient through this lock.
                ' disposedValue is checked again inside the lock, so a handler disposed while
                ' waiting does not accept.
                SyncLock sockServer
                    If disposedValue Then
                        Return
                    End If
                    sockClient = sockServer.AcceptTcpClient
                    Call WriteLog(msThreadID & " => " & "Connected.", msLogFile)
                End SyncLock
            Catch ex As Exception
                Call WriteErr(ex, msThreadID & ":RunHandle.Accept" & _T("連線錯誤", ""), msErrFile)
                GoTo NextLoop
            End Try
            sTemp1 = ""


            Try
                pStream = sockClient.GetStream()
                ' With SingleCMD Y, reads and writes time out after 5 seconds. Otherwise only
                ' reads time out, after 10 seconds. A timeout raises an exception that ends the
                ' connection.
                If msSingleCMD = "Y" Then
                    pStream.ReadTimeout = 5000
                    pStream.WriteTimeout = 5000
                Else
                    pStream.ReadTimeout = 10000
                End If
            Catch ex As Exception
                Call WriteErr(ex, msThreadID & ":Get ClientStream Error", msErrFile)
                GoTo NextLoop
            End Try

            '取得Client的IP
            sClientIP = ""
            Try
                sClientIP = sockClient.Client.RemoteEndPoint.ToString
                If sClientIP.IndexOf(":") > 0 Then
                    sClientIP = sClientIP.Substring(0, sClientIP.IndexOf(":"))
                End If
            Catch ex As Exception
                Call WriteErr(ex, msThreadID & "Get Client IP Error.", msErrFile)
            End Try

            Try

                sEchoMsg = msThreadID & _T("接受連線", "") & ":" & sClientIP
                ' If a NotifyEvent handler throws, the client is closed and the loop returns to
                ' accept the next connection.
                RaiseEvent NotifyEvent(sEchoMsg)
            Catch ex As Exception
                Call WriteErr(ex, msThreadID & "Connect DB Error", msErrFile)
                sockClient.Close()
                GoTo NextLoop
            End Try


            ' Each pass clears the buffer after any carried-over bytes. This stops stale bytes
            ' from an earlier read from matching the byte 3 search below.
            Do
                ' 緩衝區未使用部分初始化為0

                System.Array.Clear(bReturnData, iPending, bReturnData.Length - iPending)

                nBytes = 0
                Try
                    ' Bytes left over from the previous message are already at the front of the
                    ' buffer, so they are processed before any new Read.
                    If iPending > 0 Then
                        nBytes = iPending
                        iPending = 0
                    Else
                        nBytes = pStream.Read(bReturnData, 0, bReturnData.Length)
                    End If
                    ' A zero read means the client closed its side, and the connection ends.
                    If nBytes <= 0 Then
                        Call WriteLog(msThreadID & ":StreamSock Read Null, Exit DO/Close Socket i=" & CStr(nBytes), msLogFile)
                        Exit Do
                    End If
                    ' Byte 3 ends a message. The search covers the whole buffer, which is why the
                    ' unused part is zeroed first.
                    Dim iEndIndex As Integer = Array.IndexOf(bReturnData, CByte(3))

                    If iEndIndex = -1 Then
                        '沒有結束碼，續讀取全部資料
                        If iDataLength = 0 Then
                            ' With no terminator yet, the chunk is appended to bytes and reading
                            ' continues. The array keeps one slot more than the data length.
                            ReDim bytes(nBytes) '多一個BYTE 準備放3
                            System.Buffer.BlockCopy(bReturnData, 0, bytes, 0, nBytes)
                        Else
                            ReDim Preserve bytes(iDataLength + nBytes)
                            System.Buffer.BlockCopy(bReturnData, 0, bytes, iDataLength, nBytes)
                        End If
                        iDataLength += nBytes
                        Call WriteLog(msThreadID & ": Buffer Full, continue read.=>" & CStr(iDataLength), msLogFile)
                        Continue Do
                    End If

                    '把這次的資料放入資料匯總區
                    If iDataLength = 0 Then
                        ' ReDim to iEndIndex allocates iEndIndex+1 bytes but copies only
                        ' iEndIndex. The spare last slot is why decoding below uses Length - 1.
                        ReDim bytes(iEndIndex)
                        System.Buffer.BlockCopy(bReturnData, 0, bytes, 0, iEndIndex)
                    Else
                        ReDim Preserve bytes(iDataLength + iEndIndex)
                        System.Buffer.BlockCopy(bReturnData, 0, bytes, iDataLength, iEndIndex)
                    End If
                    iDataLength += iEndIndex

                    ' Bytes after the terminator start the next message. For example, with 10
                    ' bytes read and the terminator at index 7, the 2 bytes at indexes 8 and 9
                    ' move to the front of the buffer.
                    iPending = nBytes - iEndIndex - 1
                    If iPending > 0 Then Array.Copy(bReturnData, iEndIndex + 1, bReturnData, 0, iPending)


                    ' 全部資料匯總完成

                    Dim sCMDType As String        '命令的類別
                    Dim sAPID As String          'AppID
                    Dim sCMDVer As String        '命令的版本
                    Dim sResult As String

                    ' The text is decoded as UTF-8 or as the system ANSI code page, matching
                    ' SendMessage. In UTF-8 mode the optional character substitution is applied
                    ' afterwards.
                    If msUTF8MODE = "Y" Then
                        'UTF8編碼
                        sTemp1 = System.Text.Encoding.UTF8.GetString(bytes, 0, bytes.Length - 1)

                        If msJP2BIG5 = "Y" Then
                            '轉換日文的Unicode 到BIG5編碼
                            sTemp1 = ConvJP2BIG5(sTemp1)
                        End If
                    Else
                        sTemp1 = System.Text.Encoding.Default.GetString(bytes, 0, bytes.Length - 1)
                    End If

                    sTemp = msThreadID & ":   =>" & sTemp1
                    Call WriteLog(sTemp, msLogFile)
                    sResult = ""

                    ' A message needs at least 12 bytes of header. Shorter ones get an error reply
                    ' and the connection stays open.
                    If iDataLength < 12 Then
                        sResult = "APIDMSG_T_E0Unknown_Message:" & sTemp1
                        Call SendMessage(sResult, pStream)
                        iDataLength = 0
                        nBytes = 0
                        Continue Do
                    End If

                    ' Bytes 0 to 3 hold the APID, 4 to 9 the command type, and 10 and 11 the
                    ' version. The payload starts at character 13 of the decoded text.
                    sAPID = System.Text.Encoding.ASCII.GetString(bytes, 0, 4)
                    sCMDType = System.Text.Encoding.ASCII.GetString(bytes, 4, 6)
                    sCMDVer = System.Text.Encoding.ASCII.GetString(bytes, 10, 2)
                    sTemp = Mid(sTemp1, 13)
                    ' Command types are matched in any case. Each handler returns a reply whose
                    ' characters 11 and 12 are the status.
                    Select Case sCMDType.ToUpper

                        Case "ECHOSV"
                            sResult = sAPID & sCMDType & "00000000" & CType(sockClient.Client.RemoteEndPoint, IPEndPoint).Port.ToString
                        Case "TCPCNT"
                            sResult = MsgTCPCNT(sAPID, sCMDType, sCMDVer, sTemp)
                        Case "OPENTB"
                            sResult = MsgOpenTB(sAPID, sCMDType, sCMDVer, sTemp)
                        Case "ORDERB"
                            ' ORDERB goes to a customer-specific order handler when the CustCode
                            ' INI value is TB or C1, and to MsgOrderB otherwise.
                            If msCustCode = "TB" Then
                                sResult = MsgOrderTB(sAPID, sCMDType, sCMDVer, sTemp, pStream)
                                Call WriteLog("CustCode=TB", msLogFile)
                            ElseIf msCustCode = "C1" Then
                                Call WriteLog("CustCode=C1, MSG:" & sTemp, msLogFile)
                                sResult = MsgOrderC1(sAPID, sCMDType, sCMDVer, sTemp, pStream)
                            Else
                                sResult = MsgOrderB(sAPID, sCMDType, sCMDVer, sTemp, pStream)
                            End If
                        Case "SERVER"
                            sResult = MsgServer(sAPID, sCMDType, sCMDVer, sTemp)
                        Case "ORDERT"
                            sResult = MsgOrderT(sAPID, sCMDType, sCMDVer, sTemp)
                        Case "PORDER" '採購單輸入POrder
                            sResult = MsgPOrder(sAPID, sCMDType, sCMDVer, sTemp)
                        Case "QRYORD"
                            sResult = MsgQryOrder(sAPID, sCMDType, sCMDVer, sTemp)
                        Case "SELECT"
                            sResult = MsgSelect(sAPID, sCMDType, sCMDVer, sTemp)
                        Case "RTNODR"
                            sResult = MsgReturnOrder(sAPID, sCMDType, sCMDVer, sTemp, pStream)
                        Case "CHKUSR"
                            sResult = MsgCheckUser(sAPID, sCMDType, sCMDVer, sTemp)
                        Case "GETUSR"
                            sResult = MsgGetUser(sAPID, sCMDType, sCMDVer, sTemp)
                        Case "KPFIRE"
                            sResult = MsgKPFire(sAPID, sCMDType, sCMDVer, sTemp, pStream)
                        Case "ORDLST"
                            sResult = MsgORDLST(sAPID, sCMDType, sCMDVer, sTemp)
                        Case "CSBELL"
                            sResult = MsgCSBELL(sAPID, sCMDType, sCMDVer, sTemp)
                        Case "OPNTBL"  '開台
                            sResult = MsgOPNTBL(sAPID, sCMDType, sCMDVer, sTemp)
                        Case Else
                            sResult = sAPID & sCMDType & "E0Unknown_Message:" & sTemp1
                    End Select

                    ' An empty result sends nothing back to the client.
                    If sResult = "" Then
                    Else
                        sTemp = msThreadID & ":BSend=>" & sResult
                        Call WriteLog(sTemp, msLogFile)
                        Call SendMessage(sResult, pStream)

                        ' Any status other than 00 logs the request and reports both the request
                        ' and the reply through NotifyEvent.
                        If Mid(sResult, 11, 2) <> "00" Then
                            sTemp = msThreadID & ":Get=>" & sTemp1
                            Call WriteLog(sTemp, msLogFile)
                            RaiseEvent NotifyEvent(sTemp)

                            sTemp = msThreadID & ":Send=>" & sResult
                            RaiseEvent NotifyEvent(sTemp)
                        Else
                            sTemp = msThreadID & ":Send OK."
                            Call WriteLog(sTemp, msLogFile)
                        End If
                    End If

                    iDataLength = 0
                    nBytes = 0
                    ' The data length is reset for the next message. In SingleCMD mode the
                    ' connection ends after this one reply.
                    If msSingleCMD = "Y" Then
                        '使用後結束
                        Exit Do
                    End If
                Catch ex As Exception
                    ' Any error while reading or handling a message ends this connection but not
                    ' the handler thread.
                    Call WriteErr(ex, msThreadID & "DoLoop=>Client Data Error.", msErrFile)
                    iDataLength = 0
                    Exit Do
                End Try

            Loop

            iDataLength = 0
            iPending = 0
            ' nBytes is zero after a client close or a completed command, so a nonzero value here
            ' means the loop ended some other way.
            If nBytes <> 0 Then
                Call WriteLog(msThreadID & ":stream Read loop error, Restart sockClient, i = " & CStr(nBytes), msLogFile)
            End If

            Try
                sockClient.Close()
            Catch ex As Exception
                Call WriteErr(ex, msThreadID & ":RunHandle.Close", msErrFile)
            End Try
NextLoop:
        End While
    End Sub

    Public Function ProcessMsg(ByVal psMsgType As String, ByVal pbaGet() As Byte) As Byte()
        Dim pBuf(1024) As Byte
        Try


            ProcessMsg = pBuf
        Catch ex As Exception
            WriteErr(ex, "ProcessMsg", msErrFile)
            ProcessMsg = pBuf
        End Try
    End Function

    ''' <summary>
    ''' Encodes the reply as UTF-8 or as system ANSI text, matching the decoding in RunHandle, and
    ''' writes it followed by byte 3. Write errors are only logged.
    ''' </summary>
    Private Sub SendMessage(ByVal psSendData As String, ByRef pSock As System.Net.Sockets.NetworkStream)
        Dim baRtn() As Byte
        Dim sHead As String = Chr(3)

        Try
            Dim ba() As Byte

            If msUTF8MODE = "Y" Then
                'UTF 8 編碼
                ba = System.Text.Encoding.UTF8.GetBytes(psSendData)
            Else
                'ANSI 編碼
                ba = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Default, System.Text.Encoding.Default.GetBytes(psSendData))
            End If
            ' The array is one byte longer than the encoded text so the terminator fits at the
            ' end.
            ReDim baRtn(ba.Length)

            System.Buffer.BlockCopy(ba, 0, baRtn, 0, ba.Length)
            baRtn(ba.Length) = 3
            pSock.Write(baRtn, 0, baRtn.Length)
        Catch ex As Exception
            Call WriteErr(ex, "SendMessage", msErrFile)
        End Try
    End Sub

End Class
