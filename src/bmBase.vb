' Printer and maintenance helpers: they download program updates over FTP, route output to
' printers, probe printer status, list the printers Windows knows, and derive small digit keys.
' The printer routines pick a transport from the printer string. A COM or LPT prefix goes to the
' port routines, a name containing a dot is treated as a network address on TCP port 9100, and
' anything else goes to the EscP driver routines. For network printers, EP_Open resets the
' module-level buffer mbaEP_Buf, EP_Line and EP_Put append to it, and EP_Close sends it, so calls
' must come in that order. Option Compare Text makes the string comparisons and InStr calls here
' ignore case.
Option Compare Text

Imports ADODB
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.IO.Ports.SerialPort
Imports Microsoft.Win32
Imports C1.Win.C1Command

Partial Module bmBase

    ''' <summary>
    ''' Downloads psProgName from the FTP host into psDir, keeping the previous copy as a .bak file,
    ''' and returns True only when the new file is in place. A name starting with UPD is launched
    ''' afterwards and the process ends. Every failure path shows a message box and returns False.
    ''' </summary>
    Public Function UpdateAP7(psProgName As String, psDir As String, Optional psHostPath As String = "/") As Boolean
        On Error GoTo ErrHand
        Dim Ret As Boolean, hInternetSession As Integer, hFTPSession As Integer, psUserPass As String, psPassWord As String
        Dim strFile As String, pPrgFile As String, strBak As String, strTmp As String, psHostName1 As String, psHostName2 As String
        Dim lReturn As Boolean, strMsg As String

        UpdateAP7 = False

        If Not DirExists(psDir) Then
            strMsg = _T("資料夾錯誤", "") & ":" & psDir
            WriteLog(strMsg)
            MsgBox(strMsg)
            GoTo Exit_Sub
        End If

        strFile = psDir & "\" & psProgName
        strBak = psDir & "\" & GetFileNameNoExt(psProgName) & ".bak"
        strTmp = psDir & "\" & GetFileNameNoExt(psProgName) & ".tmp"
        ' File.Delete raises nothing when the file is absent, so these lines only clear leftovers
        ' from an earlier run. A locked file raises an error, which goes to ErrHand.
        File.Delete(strBak)
        File.Delete(strTmp)

        ' WinINet handles are tested with <= 0 because a zero handle means the call failed.
        hInternetSession = InternetOpen(vbNullString, 0, vbNullString, vbNullString, 0)
        If hInternetSession <= 0 Then
            strMsg = _T("無法開啟連線", "")
            MsgBox(strMsg)
            GoTo Exit_Sub
        End If

        psHostName1 = "203.0.113.10"
        psHostName2 = "203.0.113.10"
        ' If the first host refuses the connection, the second host name is tried. On success the
        ' user is told the fallback was used, and the download continues.
        hFTPSession = InternetConnect(hInternetSession, psHostName1, 0, "<FTP_USER>", "<FTP_PASSWORD>", 1, INTERNET_FLAG_PASSIVE, 0)
        If hFTPSession <= 0 Then
            hFTPSession = InternetConnect(hInternetSession, psHostName2, 0, "<FTP_USER>", "<FTP_PASSWORD>", 1, INTERNET_FLAG_PASSIVE, 0)
            If hFTPSession <= 0 Then
                strMsg = _T("無法登入FTP:" & psHostName1 & "/" & psHostName2, "")
                MsgBox(strMsg)
                WriteLog(strMsg)
                GoTo Exit_Sub
            Else
                strMsg = _T("無法登入FTP:", "") & psHostName1 & ", " & _T("使用FTP2:", "") & psHostName2
                MsgBox(strMsg)
                WriteLog(strMsg)
            End If
        End If

        ' Only a non-root path triggers a directory change; with the default path the file is
        ' fetched from the session's starting directory.
        If psHostPath <> "/" Then
            lReturn = FtpSetCurrentDirectory(hFTPSession, psHostPath)
            If Not lReturn Then
                strMsg = _T("無法CD到下載目錄", "") & ":" & psHostPath
                MsgBox(strMsg)
                WriteLog(strMsg)
                GoTo Exit_Sub
            End If
        End If

        ' The download is written to the .tmp path, so a failed or partial transfer never replaces
        ' the working program file.
        lReturn = FtpGetFile(hFTPSession, psProgName, strTmp, False, FILE_ATTRIBUTE_NORMAL, -2147483646, 0)
        If Not lReturn Then
            strMsg = _T("無法下載檔案", "")
            MsgBox(strMsg)
            WriteLog(strMsg)
            GoTo Exit_Sub
        End If

        ' Order matters: the old file must move to .bak before the temp file can take its name. On
        ' a first install there is nothing to back up.
        If FileExists(strFile) Then Rename(strFile, strBak)
        Rename(strTmp, strFile)

        ' The downloaded installer is started, and End then terminates this process at once, so
        ' the True return below is never reached on this path.
        If UCase(LeftFS(psProgName, 3)) = "UPD" Then
            strMsg = psHostName1 & _T("即將開始安裝更新檔, 程序將自動結束", "")
            MsgBox(strMsg)
            StartDoc(strFile, 1)
            End
        Else
            strMsg = psHostName1 & _T("下載OK", "") & ":" & psProgName
            MsgBox(strMsg)
        End If
        UpdateAP7 = True
Exit_Sub:
        On Error Resume Next
        Exit Function

ErrHand:
        ErrorProc("UpdateAP7")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Writes one line of text to the printer opened by EP_Open, with CrLf appended. For network
    ''' printers the bytes are only buffered until EP_Close. Returns False when the port write fails
    ''' or an error is raised.
    ''' </summary>
    Public Function EP_Line(psPrinter As String, piPtr As IntPtr, psText As String) As Boolean
        On Error GoTo ErrHand
        Dim strText As String, bArray() As Byte

        EP_Line = False

        strText = psText & vbCrLf
        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If Not PortPut(piPtr, strText) Then GoTo Exit_Sub
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    ' The text is converted with the system default encoding before it joins the
                    ' network buffer, so the printer receives bytes in that code page.
                    bArray = System.Text.Encoding.Default.GetBytes(strText)
                    EP_Put(psPrinter, piPtr, bArray)
                Else
                    EscP_Text(piPtr, strText)
                End If
        End Select

        EP_Line = True
Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("EP_Line", "")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Uses the same routing as EP_Line but sends the text as it is, with no line ending added.
    ''' </summary>
    Public Function EP_Put(psPrinter As String, piPtr As IntPtr, psText As String) As Boolean
        On Error GoTo ErrHand
        Dim bArray() As Byte

        EP_Put = False

        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If Not PortPut(piPtr, psText) Then GoTo Exit_Sub
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    bArray = System.Text.Encoding.Default.GetBytes(psText)
                    EP_Put(psPrinter, piPtr, bArray)
                Else
                    EscP_Text(piPtr, psText)
                End If
        End Select

        EP_Put = True
Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("EP_Put", "")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' This byte overload does the actual buffering for network printers; it also serves the port
    ''' and driver paths directly.
    ''' </summary>
    Public Function EP_Put(psPrinter As String, piPtr As IntPtr, pArray() As Byte) As Boolean
        On Error GoTo ErrHand
        Dim i As Integer

        EP_Put = False

        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If Not PortPut(piPtr, pArray) Then GoTo Exit_Sub
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    ' Appends by growing the buffer. With 5 bytes buffered and a 3-byte array, i
                    ' is 5, the ReDim sets upper bound 7 (8 bytes), and the copy starts at index
                    ' 5. mbaEP_Buf must already exist, which EP_Open ensures; otherwise .Length
                    ' raises and the function returns False.
                    i = mbaEP_Buf.Length
                    ReDim Preserve mbaEP_Buf(mbaEP_Buf.Length + pArray.Length - 1)
                    pArray.CopyTo(mbaEP_Buf, i)
                Else
                    EscP_Bytes(piPtr, pArray)
                End If
        End Select

        EP_Put = True
Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("EP_Put(Byte)", "")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Prepares a printer for output. piPtr receives the port or driver handle, and it is set to 0
    ''' for network printers, which hold no connection until EP_Close. Returns False if the port or
    ''' driver cannot be opened or the network printer fails its status check.
    ''' </summary>
    Public Function EP_Open(psPrinter As String, ByRef piPtr As IntPtr, Optional piBaudRate As Integer = 9600, Optional piParity As Integer = 0) As Boolean
        On Error GoTo ErrHand
        Dim bRet As Boolean, strErrMsg As String

        EP_Open = False
        strErrMsg = ""
        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If Not PortOpen(psPrinter, piPtr, 9600, 0, 1000, 8) Then Exit Function
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    ' Network printers are probed here, so an offline or unreachable printer fails
                    ' EP_Open rather than failing later in EP_Close.
                    bRet = CheckNetPrinter(psPrinter, strErrMsg)
                    If Not bRet Then
                        WriteLog("IP Printer connect Error" & psPrinter & ":" & strErrMsg)
                        GoTo Exit_Sub
                    End If
                    piPtr = 0
                    ' ReDim to upper bound -1 leaves a zero-length array. This discards the
                    ' previous job's bytes and gives later appends a non-Nothing array to grow.
                    ReDim Preserve mbaEP_Buf(-1)
                    WriteLog("mbaEP_Buf resize to 0")
                Else
                    If Not EscP_Open(psPrinter, piPtr) Then GoTo Exit_Sub
                End If
        End Select

        EP_Open = True
Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("EP_Open", "")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Finishes a print job. For network printers this is where the buffered bytes are actually
    ''' sent, over a fresh TCP connection to port 9100 with a 5-second connect limit.
    ''' </summary>
    Public Function EP_Close(psPrinter As String, piPtr As IntPtr) As Boolean
        On Error GoTo ErrHand
        Dim strErrMsg As String, tcpClient As TcpClient, Stream As NetworkStream, psPrintPort As String

        EP_Close = False

        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If Not PortClose(piPtr) Then GoTo Exit_Sub
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    psPrintPort = "9100"
                    strErrMsg = ""
                    tcpClient = New TcpClient
                    If Not SockConnect(tcpClient, psPrinter, psPrintPort, strErrMsg, 5) Then
                        WriteLog("EP_Put Error. IP_" & psPrinter & ":" & strErrMsg)
                        GoTo Exit_Sub
                    End If

                    Stream = tcpClient.GetStream()
                    ' The whole buffer goes out in one write. It is not cleared here, so a second
                    ' EP_Close without a new EP_Open would resend the same bytes.
                    Stream.Write(mbaEP_Buf, 0, mbaEP_Buf.Length)
                    Stream.Close()
                    tcpClient.Close()
                    Pause(0.1)
                Else
                    EscP_Close(piPtr)
                End If
        End Select

        EP_Close = True
Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("EP_Close", "")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Checks every printer registered with Windows and returns True only when none of the network
    ''' or COM/LPT printers failed its check. psProcMsg receives one line per printer with its port
    ''' and result, and the same text is written to psErrFileName when a name is given.
    ''' </summary>
    Public Function CheckAllPrinters(ByRef psProcMsg As String, Optional psErrFileName As String = "") As Boolean
        On Error GoTo ErrHand
        Dim regKey As RegistryKey, regSubKey As RegistryKey, key As String, Value As String, strMsg As String
        Dim strPrinterName As String, strDevice As String, strIP As String, ArySubKey() As String
        Dim strRemark As String, bIP_Err As Boolean, strErrMsg As String

        CheckAllPrinters = False
        bIP_Err = False
        ' If the Printers key cannot be opened, regKey is Nothing and the next line raises. The
        ' function then returns False with psProcMsg unchanged.
        regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Print\Printers\")
        strMsg = ""
        ArySubKey = regKey.GetSubKeyNames

        For Each strPrinterName In ArySubKey
            regSubKey = regKey.OpenSubKey(strPrinterName)
            strDevice = CStr(regSubKey.GetValue("Port"))
            If strMsg <> "" Then strMsg = strMsg & vbCrLf
            strRemark = ""
            strErrMsg = ""
            ' Ports with any other prefix are listed with an empty remark and never count as
            ' failures.
            Select Case UCase(Mid(strDevice, 1, 3))
                Case "IP_"
                    ' Mid from position 4 drops the IP_ prefix, leaving the address that
                    ' CheckNetPrinter connects to.
                    strIP = Mid(strDevice, 4)
                    If CheckNetPrinter(strIP, strErrMsg) Then
                        strRemark = _T("連線測試OK", "")
                    Else
                        bIP_Err = True
                        strRemark = strErrMsg
                    End If
                Case "LPT", "COM"
                    If CheckComPrinter(strDevice, strErrMsg) Then
                        strRemark = _T("連線測試OK", "")
                    Else
                        bIP_Err = True
                        strRemark = strErrMsg
                    End If
            End Select
            strMsg = strMsg & strPrinterName & " [" & strDevice & "] " & strRemark
        Next

        psProcMsg = strMsg

        If psErrFileName <> "" Then
            WriteText(strMsg, psErrFileName, Nothing)
        End If
        If bIP_Err Then
            CheckAllPrinters = False
        Else
            CheckAllPrinters = True
        End If

Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("CheckAllPrinters", "")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Returns the Port value of the named printer from the registry, or an empty string when no
    ''' printer matches. Under Option Compare Text, the name match ignores case.
    ''' </summary>
    Public Function GetPrinterPort(psPrinter As String) As String
        On Error GoTo ErrHand
        Dim regKey As RegistryKey, regSubKey As RegistryKey, key As String, Value As String, strMsg As String
        Dim strPrinterName As String, strDevice As String, strIP As String, ArySubKey() As String

        GetPrinterPort = ""
        regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Print\Printers\")
        strMsg = ""
        ArySubKey = regKey.GetSubKeyNames

        For Each strPrinterName In ArySubKey
            If strPrinterName = psPrinter Then
                regSubKey = regKey.OpenSubKey(strPrinterName)
                strDevice = CStr(regSubKey.GetValue("Port"))
                GetPrinterPort = strDevice
                Exit For
            End If
        Next

Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("GetPrinterPort")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Builds a CrLf-separated list of installed printers in the form name =[driver] =&gt; port.
    ''' Names whose first 13 characters match the XPS prefix are skipped.
    ''' </summary>
    Public Function GetLocalPrinters() As String
        On Error GoTo ErrHand
        Dim regKey As RegistryKey, regSubKey As RegistryKey, key As String, Value As String, strMsg As String
        Dim strPrinterName As String, strDevice As String, strIP As String, ArySubKey() As String

        GetLocalPrinters = ""
        regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Print\Printers\")
        strMsg = ""
        ArySubKey = regKey.GetSubKeyNames

        For Each strPrinterName In ArySubKey
            If Mid(strPrinterName, 1, 13) = "Microsoft XPS" Then Continue For
            regSubKey = regKey.OpenSubKey(strPrinterName)
            strDevice = CStr(regSubKey.GetValue("Port"))
            If strMsg <> "" Then strMsg = strMsg & vbCrLf
            strMsg = strMsg & strPrinterName & " =[" & regSubKey.GetValue("Printer Driver") & _T("] =>", "") & "" & strDevice & ""
        Next

        GetLocalPrinters = strMsg

Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("GetLocalPrinters", "")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Returns an IPv4 address of this host: the first one starting with 192.168 if any exists,
    ''' otherwise the last IPv4 address listed, or an empty string when there is none. For example,
    ''' a list of 10.x, 192.168.x and 172.x addresses returns the 192.168.x one, because the loop
    ''' stops there.
    ''' </summary>
    Public Function GetLocalIP() As String
        On Error GoTo ErrHand
        Dim iph As System.Net.IPHostEntry, ipa As System.Net.IPAddress, strLocalIP As String

        GetLocalIP = ""
        iph = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)
        strLocalIP = ""
        For Each ipa In iph.AddressList
            If ipa.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                strLocalIP = ipa.ToString
                If Mid(strLocalIP, 1, 7) = "192.168" Then
                    Exit For
                End If
            End If
        Next

        GetLocalIP = strLocalIP
Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("GetLocalIP", "")
        Resume Exit_Sub

    End Function

    ''' <summary>
    ''' Opens the given port and sends a status query. When the reply shows either tested bit, it
    ''' sends the cancel sequence and reads that reply. After a successful open, Exit_Sub closes the
    ''' port on every path.
    ''' </summary>
    Public Sub ClearPrintJob_TM(psPort As String)

        Dim iPtr As IntPtr
        On Error GoTo ErrHand

        If Not PortOpen(psPort, iPtr, 9600, 0, 1000, 8) Then
            MsgBox("ClearPrintJob_TM 無法開啟:" & psPort)
            Exit Sub
        End If

        'Clear Printer(2 & Clear Print Job(3)
        Dim bArray() As Byte
        bArray = {16, 4, 4}
        PortPut(iPtr, bArray)
        Dim bRes(3) As Byte, strMsg As String
        ' The reply buffer holds four bytes; only the first byte is examined below.
        If Not PortRead(iPtr, bRes, 0, 0) Then
            MsgBox("PortRead Error")
        Else
            'Cancel all jobs
            Dim bByte(9) As Byte
            bByte(0) = 16
            bByte(1) = 20
            bByte(2) = 8
            bByte(3) = 1
            bByte(4) = 3
            bByte(5) = 20
            bByte(6) = 1
            bByte(7) = 6
            bByte(8) = 2
            bByte(9) = 8
            Dim bCancel(2) As Byte
            ' Masking with 12 tests whether either of the bits with values 4 and 8 is set in the
            ' first reply byte; Val only turns the byte into a number.
            If (Val(bRes(0)) And 12) > 0 Then
                PortPut(iPtr, bByte)
                If PortRead(iPtr, bCancel, 0, 0) Then
                    strMsg = HexDumpA(bCancel, 10, " ")
                End If
            End If
        End If
Exit_Sub:
        On Error Resume Next
        PortClose(iPtr)
        Exit Sub
ErrHand:
        ErrorSave("ClearPrintJob_TM", "")
        Resume Exit_Sub

    End Sub

    ''' <summary>
    ''' Sends paCMD and fills paResponse with the printer's reply. Port printers get their own
    ''' open-send-read-close cycle, and network printers are reached over port 9100. Driver printers
    ''' cannot be queried and return False with psErrMsg set.
    ''' </summary>
    Public Function EP_Talk(psPrinter As String, piPtr As IntPtr, paCMD() As Byte, paResponse() As Byte, ByRef psErrMsg As String) As Boolean
        Dim iPtr As IntPtr
        On Error GoTo ErrHand
        Dim i As Integer, strPrintPort As String, bRet As Boolean, psIP As String
        Dim Len_Byte As Integer = paResponse.Length, bytesRead As Integer, tcpClient As TcpClient, Stream As NetworkStream
        EP_Talk = False

        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If Not PortOpen(psPrinter, iPtr, 9600, 0, 1000, 8) Then
                    psErrMsg = _T("無法開啟通訊埠:" & psPrinter, "")
                Else
                    PortPut(iPtr, paCMD)
                    ' The 0.1-second pause gives the printer time to answer before PortRead asks
                    ' for up to paResponse.Length bytes.
                    Pause(0.1)
                    bRet = PortRead(iPtr, paResponse, Len_Byte, i)
                    PortClose(iPtr)
                    EP_Talk = bRet
                End If
            Case Else
                If InStr(psPrinter, ".") <= 0 Then
                    psErrMsg = _T("無法對印表機驅動作Talk通訊", "")
                    GoTo Exit_Sub
                End If
                strPrintPort = "9100"
                psIP = psPrinter
                tcpClient = New TcpClient
                ' When the connect fails, SockConnect supplies psErrMsg and the function returns
                ' False.
                If Not SockConnect(tcpClient, psIP, strPrintPort, psErrMsg, 5) Then Exit Function
                Stream = tcpClient.GetStream()
                Stream.Write(paCMD, 0, paCMD.Length)
                ' With the 5000 ms timeout, a silent printer raises an error that ErrHand handles
                ' instead of blocking. Success is reported for any reply, even one shorter than
                ' paResponse, so callers must not assume the buffer was filled.
                Stream.ReadTimeout = 5000
                bytesRead = Stream.Read(paResponse, 0, Len_Byte)
                Stream.Close()
                tcpClient.Close()
                EP_Talk = True
        End Select

Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("EP_Talk")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Probes a network printer on port 9100 with a status request. Returns True only when a byte
    ''' comes back and its bit 3 reads 0; otherwise psErrMsg receives a short reason. EP_Open and
    ''' CheckAllPrinters rely on this check.
    ''' </summary>
    Public Function CheckNetPrinter(psIP As String, ByRef psErrMsg As String) As Boolean
        On Error GoTo ErrHand
        Dim bRet As Boolean, i As Integer, j As Integer, Len_Byte As Integer, bAnswer As Byte, iValue As Integer, iOffLine As Integer
        Dim bComd(2) As Byte, strPrinterIP As String, ReadBuffer(0 To 1) As Byte
        Dim tcpClient As TcpClient, Stream As NetworkStream, strPrintPort As String
        strPrintPort = "9100"

        CheckNetPrinter = False

        tcpClient = New TcpClient
        If Not SockConnect(tcpClient, psIP, strPrintPort, psErrMsg, 5) Then
            ' The fixed message replaces any detail SockConnect wrote, and this path returns
            ' without reaching the Exit_Sub cleanup.
            psErrMsg = "連線失敗"
            Exit Function
        End If

        Stream = tcpClient.GetStream()
        '建立傳送的資料

        '檢查狀態指令
        bComd(0) = DLE
        bComd(1) = EOT 'DCS(EOT / ENQ)
        bComd(2) = 1

        '寫入要傳送的資料到資料流
        Stream.Write(bComd, 0, bComd.Length)

        'Read data into buffer
        Len_Byte = 1
        ' Read returns 0 when the printer closes the connection without sending anything.
        ' ReadBuffer(0) then stays 0, so the count, not the value, decides the no-reply case.
        i = Stream.Read(ReadBuffer, 0, Len_Byte)
        iValue = Convert.ToInt32(ReadBuffer(0))
        If i = 0 Then
            psErrMsg = _T("無回應", "")
            GoTo Exit_Sub
        End If
        ' GetBit reports bit 3 of the status byte through iOffLine, and a value of 1 is treated as
        ' offline.
        If Not GetBit(iValue, 3, iOffLine) Then
            psErrMsg = _T("狀態有問題", "")
            GoTo Exit_Sub
        End If
        If iOffLine = 1 Then
            psErrMsg = _T("設備OffLine", "")
            GoTo Exit_Sub
        End If

        CheckNetPrinter = True

Exit_Sub:
        ' This cleanup runs after both success and failure, so every path that got past the
        ' connect closes the stream and socket.
        On Error Resume Next
        'Close Stream and TCP Connection
        Stream.Close()
        tcpClient.Close()
        Exit Function
ErrHand:
        ErrorProc("CheckNetPrinter")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Opens a COM or LPT port, sends a reset and a status request, and returns True only when a
    ''' nonzero status byte comes back with bit 3 clear. On failure the raw status is logged, and
    ''' psErrMsg may hold the reason.
    ''' </summary>
    Public Function CheckComPrinter(psComPort As String, ByRef psErrMsg As String) As Boolean
        On Error GoTo ErrHand
        Dim intVal As Integer, strValue As String, iPtr As IntPtr, iOffLine As Integer, bAnswer As Byte
        Dim iBitError As Integer


        CheckComPrinter = False
        Dim iRead As Integer
        Dim strMsg As String = ""
        Dim bComd As String
        Dim sStatus As String = ""

        ' Only COM and LPT prefixes are accepted; any other port fails at once with a logged
        ' message.
        Select Case UCase(Mid(psComPort, 1, 3))
            Case "COM", "LPT"
            Case Else
                strMsg = _T("只支援 COM/LPT 連接埠:", "") & psComPort
                WriteLog(strMsg)
                psErrMsg = strMsg
                GoTo Exit_Sub
        End Select

        'Open COM port - MDI
        If Not PortOpen(psComPort, iPtr, 9600, 0, 1000, 8) Then
            strMsg = _T("無法開啟連接埠:", "") & psComPort
            psErrMsg = strMsg
            GoTo Exit_Sub
        End If


        '============與ZJEP-5884Lte溝通==========
        DoEvents()

        sStatus = ""
        bComd = ESC & Chr(64)
        PortPut(iPtr, bComd)
        DoEvents()
        Pause(0.1)
        bComd = ""
        PortPut(iPtr, bComd)
        Pause(0.1)
        ' Reads at most one character into sStatus; an empty string means no reply arrived.
        iRead = PortRead(iPtr, sStatus, 1, 0)

        If sStatus = "" Then
            GoTo Exit_Sub
        End If

        intVal = Asc(sStatus)
        ' A zero status byte is taken as no valid reply and fails the check.
        If intVal = 0 Then
            GoTo Exit_Sub
        End If

        If Not GetBit(intVal, 3, iOffLine) Then
            GoTo Exit_Sub
        End If
        If iBitError = 1 Or iOffLine = 1 Then
            GoTo Exit_Sub
        End If

        CheckComPrinter = True

Exit_Sub:
        On Error Resume Next
        PortClose(iPtr)
        ' Failures log the received status text, which is empty when nothing came back.
        If Not CheckComPrinter Then
            WriteLog("CheckComPrinter:ReturnCode:" & sStatus)
        End If
        Exit Function
ErrHand:
        ErrorSave("CheckPrinterCOM", "")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Derives an eight-digit key from the three trimmed inputs; if any of them is empty, the
    ''' result is empty. Each GetCRCCode result has two digits. The key takes the first digit of the
    ''' CRCs of the combined string, the name, the store ID and the phone, in that order, followed
    ''' by their last digits in the same order.
    ''' </summary>
    Public Function GetAuthKey(psCorpName As String, psStoreID As String, psTEL As String) As String
        On Error GoTo ErrHand
        Dim strComp As String, lKey As Long, strSN As String, strCRC As String
        Dim strCRC1 As String, strCRC2 As String, strCRC3 As String, strCRC4 As String

        GetAuthKey = ""
        psCorpName = Trim(psCorpName)
        If psCorpName = "" Then Exit Function
        psStoreID = Trim(psStoreID)
        If psStoreID = "" Then Exit Function
        psTEL = Trim(psTEL)
        If psTEL = "" Then Exit Function

        strComp = psCorpName & psStoreID & psTEL
        strCRC1 = GetCRCCode(psCorpName)
        strCRC2 = GetCRCCode(psStoreID)
        strCRC3 = GetCRCCode(psTEL)
        strCRC4 = GetCRCCode(strComp)
        strCRC = Left(strCRC4, 1) & Left(strCRC1, 1) & Left(strCRC2, 1) & Left(strCRC3, 1) & Right(strCRC4, 1) & Right(strCRC1, 1) & Right(strCRC2, 1) & Right(strCRC3, 1)
        ' The eight digits fit in a Long. Format pads the XOR result with leading zeros, so it
        ' always shows at least eight digits.
        lKey = Val(strCRC) Xor 12967293
        GetAuthKey = Format(lKey, "00000000")

Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("GetAuthKey")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Folds the UTF-16 bytes of the input together with XOR, XORs the result with 99, and returns
    ''' it as two digits. For example, A gives bytes 65 and 0; 65 Xor 0 is 65, and 65 Xor 99 is 34,
    ''' so the result is 34.
    ''' </summary>
    Public Function GetCRCCode(psInputString) As String
        On Error GoTo ErrHand
        Dim inpString() As Byte, iCnt As Long, lCRC As Long, lTotal As Long

        GetCRCCode = ""

        inpString = System.Text.Encoding.Unicode.GetBytes(psInputString)
        lTotal = 0
        lTotal = 0
        ' An empty input has no element 0, so the index error goes to ErrHand and the result stays
        ' empty.
        lCRC = inpString(0)
        For iCnt = 1 To UBound(inpString)
            lCRC = lCRC Xor inpString(iCnt)
        Next
        lCRC = lCRC Xor 99
        ' An XOR of bytes lies between 0 and 255, so values of 100 and above keep only their last
        ' two digits: 200 becomes 0 and is formatted as 00.
        If lCRC >= 100 Then lCRC = Right(lCRC, 2)
        GetCRCCode = Format(lCRC, "00")
Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("GetCRCCode", "")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Returns True when any open form of the application is being shown modally.
    ''' </summary>
    Public Function CheckModalForm() As Boolean
        On Error GoTo ErrHand
        Dim frm As Form

        CheckModalForm = False
        For Each frm In Application.OpenForms
            If frm.Modal Then
                CheckModalForm = True
                Exit For
            End If
        Next

Exit_Sub:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("CheckModalForm")
        Resume Exit_Sub
    End Function

    ''' <summary>
    ''' Despite its name, this is a byte sum modulo 256 over the first size bytes, not a polynomial
    ''' CRC. For example, bytes 200 and 100 give 300 Mod 256, which is 44.
    ''' </summary>
    Public Function Crc8(ByVal data() As Byte, ByVal size As Integer) As Byte
        ' With Resume Next, an index beyond the array skips that addition, so a size larger than
        ' the array sums only the bytes that exist.
        On Error Resume Next
        Dim result As Byte = 0
        Dim i As Integer
        For i = 0 To size - 1
            result = CByte((CInt(result) + data(i)) Mod 256)
        Next
        If result = 0 Then Return 0
        Return result

    End Function

    ''' <summary>
    ''' Positions a form from the PARAM settings DispTop, DispW and DispH. This happens when DispPM
    ''' is Y (in any case, under Option Compare Text) or when the primary working area is taller
    ''' than it is wide; otherwise the form is left as it is.
    ''' </summary>
    Public Sub SetDispPM(frm As Form)
        On Error GoTo ErrHand
        Dim strPM As String, decTop As Decimal, decWidth As Decimal, decHigh As Decimal
        Dim iScrHeight As Integer, iScrWidth As Integer

        strPM = getIni("PARAM", "DispPM")
        iScrHeight = Screen.PrimaryScreen.WorkingArea.Height
        iScrWidth = Screen.PrimaryScreen.WorkingArea.Width
        If strPM <> "Y" Then
            If iScrHeight <= iScrWidth Then GoTo Exit_Sub
        End If

        strPM = getIni("PARAM", "DispTop")
        decTop = ValFS(strPM)
        strPM = getIni("PARAM", "DispW")
        decWidth = ValFS(strPM)
        ' A missing or zero width falls back to the full working-area width. A zero height keeps
        ' the form's current height, while the top is applied even when it is 0.
        If decWidth = 0 Then decWidth = iScrWidth
        strPM = getIni("PARAM", "DispH")
        decHigh = ValFS(strPM)

        ' The form is taken out of maximized or minimized state and given manual placement before
        ' its bounds are set, and it is pinned to the left edge.
        frm.WindowState = FormWindowState.Normal
        frm.StartPosition = FormStartPosition.Manual
        frm.Top = decTop
        frm.Left = 0
        frm.Width = decWidth
        If decHigh > 0 Then frm.Height = decHigh

Exit_Sub:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("SetDispPM")
        Resume Exit_Sub

    End Sub

End Module
