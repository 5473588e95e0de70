Option Compare Text
Option Explicit On

Imports System.IO
Imports System.IO.Ports
Imports System.Text

Imports Microsoft.Win32
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports System.Net.Sockets
Imports ADODB

Imports System.Drawing.Printing

Partial Module bmBase

    ''' <summary>
    ''' Helpers for ESC/POS printers, serial ports, sockets, FTP, text, amounts, the registry and
    ''' brief UI alerts. Raw printing through the spooler follows a fixed order: EscP_Open starts a
    ''' RAW document and page, EscP_Bytes, EscP_Text and EscP_Line write into it, and EscP_Close
    ''' ends the page and the document and closes the handle. EscSetSpace and EP_SetSpace send the
    ''' same spacing bytes by whichever route the handle or the printer name selects. A TcpClient is
    ''' connected with SockConnect before its stream goes to SockSendRecv or SockSendData, which
    ''' share one encoding rule set by psUTF8MODE. Many routines share one error pattern: an error
    ''' jumps to L1, which logs through ErrorSave or ErrorProc and resumes at L0, where cleanup runs
    ''' and the failure value set at the start is returned. EpsonPrinterStatus resets the printer,
    ''' asks for one status byte and judges its bits, and reports the reason in psErrMsg.
    ''' </summary>
    Public Function EpsonPrinterStatus(psComPort As String, _
    Optional ByRef psErrMsg As String = "") As Boolean

        Dim lhComm As IntPtr
        Dim lsCommand As String
        Dim lbDataToRead() As Byte
        Dim lData As Byte
        Dim i As Integer
        Dim lbArray As BitArray
        Dim lbit As Boolean
        Dim lbOK As Boolean = False
        Dim lsMsg As String = ""

        ' Any runtime error goes to L1, which logs it and resumes at L0, so the port is closed and
        ' False is returned.
        On Error GoTo L1

        ' Only the first three letters are checked, so "COM3" and "LPT1" pass and "USB001" is
        ' refused with a message; UCase makes "com3" pass too.
        If UCase(Mid(psComPort, 1, 3)) <> "COM" Then
            If UCase(Mid(psComPort, 1, 3)) <> "LPT" Then
                lsMsg = _T("Only COM/LPT port supported:" & psComPort, "")
                GoTo L0
            End If
        End If

        DoEvents()
        ' A failed open puts the port name into the message and skips straight to the common exit.
        If Not PortOpen(psComPort, lhComm, 9600, 0, 1000, 8) Then
            lsMsg = _T("Open error: " & psComPort, "")
            GoTo L0
        End If

        Dim lsAllReceive As String = ""

        ' ReDim with 3 gives four bytes, indexes 0 to 3, all starting at zero; only byte 0 is read
        ' as the status.
        ReDim lbDataToRead(3)
        ' ESC @ is the ESC/POS initialize command; the short pause separates it from the status
        ' request that follows.
        lsCommand = ESC & "@"
        PortPut(lhComm, lsCommand)
        Pause(0.1)
        ' DLE EOT 1 is the ESC/POS real-time request for the printer status byte, which lands in
        ' lbDataToRead(0).
        lsCommand = Chr(DLE) & Chr(EOT) & Chr(1)
        PortPut(lhComm, lsCommand)
        PortRead(lhComm, lbDataToRead, 3, 0)

        ' BitArray over a single byte maps Get(0) to b0 and Get(7) to b7; for example a reply of
        ' &H16 (00010110) has bits 1, 2 and 4 set, passes the two fixed-bit checks, has bit 3
        ' clear and so counts as ready, while &H1E also has bit 3 set and is reported off-line.
        lbArray = New BitArray(New Byte() {lbDataToRead(0)})
        '-------------------------------------------------------------
        '           b7- b6- b5- b4- b3- b2- b1- b0
        '            0, 1 ,_off_line, 1, 1, 0,_Normal_
        '-------------------------------------------------------------

        If lbArray.Get(1) = False And lbArray.Get(4) = False Then
            ' Bits 1 and 4 are always 1 in a real status byte per the diagram, so both clear means
            ' the zeroed buffer was never filled.
            lsMsg = _T("No Response", "")
            GoTo L0
        End If

        '---------------------------------------------------------------
        If lbArray.Get(1) = False Then
            ' Bit 1 clear with bit 4 set also fails, but with an empty message.
            GoTo L0
        End If
        '---------------------------------------------------------------
        If lbArray.Get(3) = True Then
            ' Bit 3 set is the off-line flag in the diagram.
            lsMsg = _T("OFF-Line", "")
            GoTo L0
        End If
        '---------------------------------------------------------------

        lbOK = True
' Every path meets here, so psErrMsg is always overwritten and is empty when the printer is ready.
L0:
        On Error Resume Next
        psErrMsg = lsMsg
        PortClose(lhComm)

        Return lbOK

L1:
        Call ErrorSave("EpsonPrinterStatus", "")
        Resume L0
        Resume Next
        Return lbOK
    End Function

    Public Function ResetComPort(pvPort As String, _
    Optional piBaudRate As Integer = 9600) As Boolean

        Dim vMsg As String
        Dim command As String
        Dim dwResult As Long

        ' Errors are ignored from here on; the result stays False unless the end is reached.
        On Error Resume Next

        ResetComPort = False

        ' Under Option Compare Text this Select matches "com" as well as "COM"; any other prefix
        ' is logged and returns False.
        Select Case Left(pvPort, 3)
            Case "COM"
            Case Else
                vMsg = "(ResetComPort)只能重設COM通訊埠"
                Call WriteLog(vMsg)
                Exit Function
        End Select

        ' The regex allows only COM plus digits with optional spaces and a trailing colon, so "
        ' COM3: " passes and anything with extra text fails, and nothing else reaches the command
        ' line built below.
        If Not System.Text.RegularExpressions.Regex.IsMatch(pvPort, "^\s*COM[0-9]+:?\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            vMsg = "(ResetComPort)通訊埠名稱不正確:" & pvPort
            Call WriteLog(vMsg)
            Exit Function
        End If

        ' With COM3 and the default rate the command is "CMD /C MODE COM3 9600,n,8,1 ", which is
        ' no parity, 8 data bits and 1 stop bit in MODE's syntax.
        command = "CMD /C MODE " & pvPort & " " & piBaudRate & ",n,8,1 "
        Call StartDoc(command, 0)

        ' True means the command was handed to StartDoc; the outcome of MODE itself is not read
        ' here.
        ResetComPort = True
    End Function

    ''' <summary>
    ''' Returns 1 or 0 for the bit at piPos (0 is the lowest), and -1 for a position outside 0 to 7
    ''' or on error; for example GetBit(&amp;H16, 2) is 1 and GetBit(&amp;H16, 3) is 0.
    ''' </summary>
    Public Function GetBit(pbtInput As Byte, piPos As Integer) As Integer
        Dim lbAry As BitArray
        On Error GoTo L1

        GetBit = -1

        If piPos < 0 Or piPos > 7 Then
            GoTo L0
        End If

        lbAry = New BitArray(New Byte() {pbtInput})
        Select Case lbAry.Get(piPos)
            Case True
                GetBit = 1
            Case Else
                GetBit = 0
        End Select

L0:
        On Error Resume Next

        Exit Function
L1:
        Call ErrorSave("GetBit", "")
        Resume L0
        Resume Next
        Exit Function
    End Function

    ''' <summary>
    ''' Same test on an Integer by arithmetic, with the bit passed back in piBit and the Boolean
    ''' telling whether piPos was in range; positions above 7 are refused even though an Integer has
    ''' more bits.
    ''' </summary>
    Public Function GetBit(piInput As Integer, piPos As Integer, ByRef piBit As Integer) As Boolean
        On Error GoTo L1

        GetBit = False

        If piPos < 0 Or piPos > 7 Then
            GoTo L0
        End If

        ' Dividing by 2^piPos and truncating shifts the wanted bit to the lowest place, and Mod 2
        ' takes it: for 22 and position 2, 22 / 4 = 5.5, Int gives 5, 5 Mod 2 = 1.
        piBit = CInt(Int(piInput / 2 ^ piPos) Mod 2)
        GetBit = True
L0:
        On Error Resume Next
        Exit Function
L1:
        Call ErrorProc("GetBit")
        Resume L0
        Resume Next
    End Function

    ''' <summary>
    ''' Splits like Split but keeps delimiters that sit inside group characters or behind the escape
    ''' string: those are first swapped for characters absent from the text, the text is split, and
    ''' each piece gets the swap undone.
    ''' </summary>
    Public Function SplitEx(ByVal InString As String, ByVal Delimiter As String, _
         Optional ByVal GroupChar As String = Nothing, _
            Optional ByVal IgnoreConsecutiveDelimiters As Boolean = False, _
                Optional ByVal Escape As String = Nothing, _
                    Optional ByVal RemoveEscape As Boolean = True, _
                        Optional ByVal DeleteGroupCharacters As Boolean = False) As String()

        ' 分割後的資料集合
        Dim ResultArray() As String = New String() {}

        Dim breakOut As Boolean
        Dim strEscapeReplace As String = ""             ' 用來代表 Escape 符號的字元值.

        ' Errors are ignored from here on, so a failing step leaves the text as it was and the
        ' split still runs.
        On Error Resume Next

        ' 如果傳入的字串是"Nothing"，返回未初始化的陣列。
        If InString = Nothing Then
            ' Comparing a String with Nothing is true for "" as well, so both an empty and a
            ' Nothing input give an empty array.
            Return ResultArray
        End If

        ' 如果"分割符號"是一個零長度的字串，返回1個字元長度的陣列
        If Len(Delimiter) = 0 Then
            ' Split with a zero-length delimiter returns a one-element array that holds the whole
            ' string.
            Return Split(InString, "")
        End If

        Dim ReplaceChar As String                       ' 代替可能出現在 InString 中的分割符號，以隱藏該符號並避免錯誤的分割。
        Dim CurIndex As Long                            ' 目前被處理的字元的位置.
        Dim FoundPos As Long                            ' InStr 傳回的位置.
        Dim TempString As String = InString         ' 用於處理的字串.
        Dim GroupFlag As Boolean                        ' 用來指示是否在組內的旗標。

' Character codes are tried upward from Chr(1), skipping the delimiter, until one is found that
' the text does not contain.
fFindReplacementChar:    ' 尋找一個在字串中不存在的字元來代替分割符號，以避免錯誤的分割。
        CurIndex = 1
        breakOut = False

        Do While Not (breakOut)
            ' 略過等於分割符號的字元
            If StrComp(Chr(CurIndex), Delimiter, CompareMethod.Binary) <> 0 Then
                ' 測試看看 InString 中是否包含了此字元
                FoundPos = InStr(1, TempString, Chr(CurIndex), CompareMethod.Binary)
                If FoundPos = 0 Then
                    ' 這個字元 TempString 中沒有含到,所以我們可以使用這個字元.
                    ReplaceChar = Chr(CurIndex)
                    breakOut = True
                End If
            End If

            CurIndex = CurIndex + 1
        Loop

        ' 記得在這時候設定取代符號(ReplaceChar)
        ReplaceChar = Chr(CurIndex)

        ' 使用的下一個 Character 是 Escape 的代替字元.
        CurIndex = CurIndex + 1

        ' 只有設定了"Escape"時才尋找 Escape 的代替字元
        breakOut = False
        ' The escape placeholder is searched for only when an escape string is given; otherwise
        ' strEscapeReplace stays empty and no escape handling runs later.
        If Escape <> Nothing Then
            Do While Not (breakOut)
                ' 忽略等於"Escape"的字元
                If StrComp(Chr(CurIndex), Escape, CompareMethod.Text) <> 0 Then
                    FoundPos = InStr(1, TempString, Chr(CurIndex), CompareMethod.Binary)
                    If FoundPos = 0 Then
                        ' 這個字元不存在 InString 字串中,所以我們可以使用這個字元.
                        strEscapeReplace = Chr(CurIndex)
                        breakOut = True    ' 設定中止迴圈
                    End If
                End If

                CurIndex = CurIndex + 1
            Loop
        End If

        ' 將 TempString 中所有 Escape 加分割符號換成代替字元
        If Escape <> Nothing Then
            ' With Escape "\" and Delimiter ",", "a\,b,c" becomes a, placeholder, b, comma, c, so
            ' the split below sees only the second comma.
            TempString = Replace(TempString, Escape & Delimiter, strEscapeReplace)
        End If

        ' 如果 IgnoreConsecutiveDelimiters 為 true 時，忽略連續的 Delimiters 字元
        If IgnoreConsecutiveDelimiters Then
            ' The loop is needed because one Replace pass does not finish a run: ",,," becomes
            ' ",," and only a second pass gives ","; a leading or trailing delimiter still
            ' produces an empty item.
            CurIndex = InStr(1, TempString, Delimiter & Delimiter, CompareMethod.Binary)
            Do While CurIndex <> 0
                ' 將連續的 Delimiters 結構改為單一的 Delimiters 結構.
                TempString = Replace(TempString, Delimiter & Delimiter, Delimiter)
                CurIndex = InStr(1, TempString, Delimiter & Delimiter, CompareMethod.Binary)
            Loop
        End If

        ' 如果分組字元是零長度字串，則不要進行分組處理.
        If Len(GroupChar) > 0 Then
            ' GroupFlag flips at each group character, so delimiters between an opening and a
            ' closing one are overwritten in place; with GroupChar """", a,"b,c",d splits into a,
            ' "b,c" and d. Only a one-character delimiter can match the one-character Mid test.
            For CurIndex = 1 To Len(TempString)
                ' 檢查具有 GroupChar 的起始字元.
                If Mid(TempString, CurIndex, Len(GroupChar)) = GroupChar Then
                    GroupFlag = Not GroupFlag
                End If

                ' 檢查當前 TempString 中的字元是否是組內的 Delimiters ，
                ' 如果是，將這個 Delimiters 字元設定為暫時的代替符號 ReplaceChar.
                If Mid(TempString, CurIndex, 1) = Delimiter Then
                    If GroupFlag Then
                        Mid(TempString, CurIndex, 1) = ReplaceChar
                    End If
                End If
            Next
        End If


        ' 以原本與 Replacement Character 交換後的 Delimiters 字元為分割點
        ' 來將 InString 分割為子字串,並分配到結果集.
        ResultArray = Split(TempString, Delimiter)

        ' Each piece gets its hidden delimiters back before the group and escape handling.
        For CurIndex = LBound(ResultArray) To UBound(ResultArray)
            ' 重新設定,恢復 Replacement Character 為原本的 Delimiters 字元.
            ResultArray(CurIndex) = Replace(ResultArray(CurIndex), ReplaceChar, Delimiter)

            ' 需要時刪除 GroupChars 字元
            If DeleteGroupCharacters = True Then
                ' Replacing with Nothing deletes the group characters, so "b,c" in quotes becomes
                ' b,c.
                ResultArray(CurIndex) = Replace(ResultArray(CurIndex), GroupChar, Nothing)
            End If

            ' 當 escape 字元存在時
            If strEscapeReplace <> Nothing Then

                ' 檢查是否設定了RemoveEscape
                If RemoveEscape Then
                    ' 直接移除Escape字元
                    ResultArray(CurIndex) = Replace(ResultArray(CurIndex), strEscapeReplace, Delimiter)
                Else
                    ' 如果未移除，把Escape字元配合取代符改回去
                    ResultArray(CurIndex) = Replace(ResultArray(CurIndex), strEscapeReplace, Escape & Delimiter)
                End If
            End If
        Next

        ' 返回分割陣列結果
        Return ResultArray
    End Function

    ''' <summary>
    ''' Copies an ANSI HTML file to a UTF-8 file line by line and adds a charset meta line after the
    ''' HEAD tag; StreamWriter with Encoding.UTF8 also writes the UTF-8 byte order mark.
    ''' </summary>
    Public Function ConvUTF8Html(psAnsiFile As String, psUTF8File As String) As Boolean
        Dim lsData As String
        Dim lsMsg As String = ""
        Dim lsErrMsg As String = ""

        On Error GoTo L1
        ConvUTF8Html = False

        ' Append is False, so an existing target file is replaced.
        Dim reader6 As New StreamWriter(psUTF8File, False, Encoding.UTF8)

        ' A missing source file returns False.
        If Not FileExists(psAnsiFile) Then
            GoTo L0
        End If

        Dim reader5 As New StreamReader(psAnsiFile, Encoding.Default)

        While reader5.EndOfStream = False
            lsData = reader5.ReadLine()

            reader6.WriteLine(lsData)
            ' Only a line that is exactly the tag matches, case-insensitively under Option Compare
            ' Text, so "<head>" matches but an indented tag does not.
            If lsData = "<HEAD>" Then
                '<meta charset="UTF-8">
                reader6.WriteLine("<meta charset=" & QuotStr("utf-8", False) & ">")
            End If

        End While

        Call reader5.Close()

        Call reader6.Close()

        ConvUTF8Html = True
L0:
        On Error Resume Next
        Exit Function
L1:
        Call ErrorSave("ConvUTF8Html", "")
        Resume L0
        Resume Next
    End Function

    ' psErrMsg: "" = OK
    Public Function SendFTP(psHost As String, _
                            psUser As String, psPWD As String, _
                            psDir As String, psFile As String, _
                            ByRef psErrMsg As String, _
                            Optional psRemoteFile As String = "") As Boolean
        Dim lbDirOK As Boolean
        Dim lhOpen As Long
        Dim lhConnection As Long
        Dim llRet As Integer
        Dim lsMsg As String = ""

        Dim ldwFlag As Long
        Dim liResult As Integer
        Dim liError As Integer
        Dim lsBuf As String
        Dim liBufSize As Integer
        Dim lsLocal As String = ""
        Dim lsTarget As String
        Dim lsRemote As String

        On Error GoTo L1

        SendFTP = False

        '上傳FTP
        '-----------------------------------------------------------------
        lhOpen = InternetOpen("WININET", 1, Nothing, Nothing, 0)
        ' The upload runs in order: open the WinINet session, log in, change to psDir, check the
        ' local file, put it, then confirm through the server's last reply; each failure sets
        ' lsMsg and jumps to L0.
        If lhOpen = 0 Then
            lsMsg = _T("無法開啟連線", "")
            GoTo L0
        End If

        lhConnection = InternetConnect(lhOpen, psHost, INTERNET_DEFAULT_FTP_PORT, _
                                           psUser, psPWD, INTERNET_SERVICE_FTP, 0, 0)
        If lhConnection = 0 Then
            lsMsg = _T("無法登入FTP", "") & ":" & psHost & "/" & psUser
            GoTo L0
        End If

        lbDirOK = FtpSetCurrentDirectory(lhConnection, psDir)
        If Not lbDirOK Then
            lsMsg = _T("無法移到上傳文件夾", "") & ":" & psDir
            GoTo L0
        End If

        If Not FileExists(psFile) Then
            lsMsg = _T("檔案找不到", "") & ":" & psFile
            GoTo L0
        End If

        ' An empty psRemoteFile stores the file under the local file's name as GetFileName gives
        ' it.
        If psRemoteFile = "" Then
            lsRemote = GetFileName(psFile)
        Else
            '記錄檔名
            lsRemote = psRemoteFile
        End If

        llRet = FtpPutFile(lhConnection, psFile, lsRemote, &H80000002, 0)
        liResult = 0
        lsBuf = ""
        liBufSize = 0

        ' The first call learns the size of the reply text, the second fills a buffer of that
        ' size.
        Call InternetGetLastResponseInfo(liResult, lsBuf, liBufSize)
        lsBuf = New String(vbNullChar, liBufSize) ' 預留空間
        Call InternetGetLastResponseInfo(liResult, lsBuf, liBufSize)


        ' The upload counts only when the reply holds 226, the FTP reply for a completed transfer;
        ' without it a put that FtpPutFile reported as done is still treated as failed.
        If InStr(lsBuf, "226", vbTextCompare) < 1 Then
            llRet = 0
        End If

        If llRet = 0 Then
            lsMsg = _T("上傳失敗", "") & ":" & llRet
            GoTo L0
        End If

        SendFTP = True

L0:
        On Error Resume Next

        ' Only a failure writes psErrMsg, so a caller that reuses its variable has to clear it
        ' first.
        If lsMsg <> "" Then
            psErrMsg = lsMsg
        End If

        ' Both handles are closed on every path, the connection before the session.
        Call InternetCloseHandle(lhConnection)
        Call InternetCloseHandle(lhOpen)

        Exit Function

L1:
        Call ErrorProc("SendFTP")
        Resume L0
        Resume Next
    End Function


    ''' <summary>
    ''' Removes #, |, ;, CR and LF and keeps every other character; for example "A#1;B|2" becomes
    ''' "A1B2".
    ''' </summary>
    Public Function FixStr(psText As String) As String
        Dim i As Integer
        Dim lsLast As String = ""
        Dim lsOne As String = ""

        On Error GoTo L2

        FixStr = psText

        Dim mySb As New StringBuilder()

        For Each c As Char In psText
            Select Case c
                Case "#"
                Case "|"
                Case ";"
                Case CR
                Case LF
                Case Else
                    '若為檔案名稱則不取代 "*","?"
                    mySb.Append(c)
            End Select
        Next

        FixStr = mySb.ToString()

L1:
        On Error Resume Next
        Exit Function

L2:
        Call ErrorSave("FixStr", "")
        Resume L1
        Resume Next

    End Function


    ''' <summary>
    ''' Rounds to the decimals that the gAmtFmt format shows; Math.Round on a Decimal rounds a half
    ''' to the even digit, so 2.5 gives 2, 3.5 gives 4 and 1.25 under "#,##0.0" gives 1.2.
    ''' </summary>
    Public Function RoundFS(pdValue As Decimal) As Decimal
        ' On an error the result stays 0.
        On Error GoTo L0

        RoundFS = 0.00
        Select Case gAmtFmt
            Case "#,##0"
                RoundFS = Math.Round(pdValue)
            Case "#,##0.0"
                RoundFS = Math.Round(pdValue, 1)
            Case "#,##0.00"
                RoundFS = Math.Round(pdValue, 2)
            ' "General Number" and any other format keep whole values as they are and round
            ' fractions to one decimal, so 2.345 becomes 2.3.
            Case "General Number"
                If Int(pdValue) = pdValue Then
                    RoundFS = pdValue
                Else
                    RoundFS = Math.Round(pdValue, 1)
                End If
            Case Else
                If Int(pdValue) = pdValue Then
                    RoundFS = pdValue
                Else
                    RoundFS = Math.Round(pdValue, 1)
                End If
        End Select
L0:

    End Function


    Public Function SockConnect(pSock As TcpClient, psHost As String, psPort As String, ByRef psMsg As String, Optional piTimeOut As Integer = 5) As Boolean
        Dim i As Integer
        Dim lResult
        Dim lsCommand As String
        Dim lData As Byte
        Dim lbDataToRead() As Byte
        Dim lsMsg As String = ""
        Dim lsErrMsg As String = ""

        On Error GoTo L1

        SockConnect = False

        ' An empty host or port is logged, returned in psMsg and gives False without trying to
        ' connect.
        If psHost = "" Then
            lsMsg = _T("未設定遠端伺服器IP位址", "")
            Call WriteLog(lsMsg)
            psMsg = lsMsg
            GoTo L0
        End If

        If psPort = "" Then
            lsMsg = _T("未設定遠端伺服器連接埠", "")
            Call WriteLog(lsMsg)
            psMsg = lsMsg
            GoTo L0
        End If

        ' piTimeOut is in seconds and is used three times: the default 5 gives 5000 ms for
        ' receive, for send and for the connect wait.
        i = piTimeOut
        pSock.ReceiveTimeout = i * 1000
        pSock.SendTimeout = i * 1000

        ' Val reads the port from the leading digits of psPort, so "8080" gives 8080.
        lResult = pSock.BeginConnect(psHost, Val(psPort), Nothing, Nothing)
        ' WaitOne blocks the calling thread for up to the timeout while the asynchronous connect
        ' runs.
        Dim success As Boolean = lResult.AsyncWaitHandle.WaitOne(i * 1000, True)

        If Not success Then
            pSock.Close()
            ' The parameter is ByVal, so the caller's TcpClient is closed but the caller's
            ' variable still refers to it.
            pSock = Nothing
            psMsg = "Wait Fail."
            GoTo L0
        End If

        ' 檢查是否已連線
        If Not pSock.Connected Then
            pSock.Close()
            pSock = Nothing
            psMsg = "Not Connected."
            GoTo L0
        End If
        SockConnect = True

L0:
        On Error Resume Next
        Exit Function

L1:
        Call ErrorProc("SockConnect")
        Resume L0
        Resume Next
    End Function

    ''' <summary>
    ''' Sends psCommand framed by a trailing ETX (3) and reads until a received chunk contains ETX;
    ''' the text before it is returned in psReceive, and True only once the ETX is found.
    ''' </summary>
    Public Function SockSendRecv(ByRef pSR As NetworkStream, psCommand As String, ByRef psReceive As String, _
                                 Optional psUTF8MODE As String = "N", _
                                 Optional piReadTimeOut As Integer = 30) As Boolean
        Dim i As Integer
        Dim lhResult
        Dim lsCommand As String
        Dim lData As Byte
        Dim lbDataToRead() As Byte
        Dim lsErrMsg As String = ""
        Dim lsMsg As String = ""
        Dim lsPos As String
        Dim lbData As Byte
        Dim liReadSize As Integer
        Dim liPartSize As Integer
        Dim lbDataAll() As Byte
        Dim liAllSize As Integer
        Dim liPos As Integer

        Dim lbSendData() As Byte
        Dim lbSendData2() As Byte

        On Error GoTo L1

        lsPos = ""
        lbData = 3
        liReadSize = 0
        ReDim lbDataToRead(1024)
        liAllSize = 0
        liPos = -1

        SockSendRecv = False

        ' A read that waits longer than piReadTimeOut seconds raises an error, which goes to L1
        ' and returns False.
        pSR.ReadTimeout = piReadTimeOut * 1000

        ' "Y" sends UTF-8 and any other value the system ANSI code page; converting from Default
        ' to Default leaves the bytes as they are.
        If psUTF8MODE = "Y" Then
            lbSendData = System.Text.Encoding.Convert(Encoding.Default, System.Text.Encoding.UTF8, System.Text.Encoding.Default.GetBytes(psCommand))
        Else
            lbSendData = System.Text.Encoding.Convert(Encoding.Default, Encoding.Default, System.Text.Encoding.Default.GetBytes(psCommand))
        End If

        ' ReDim with Length gives Length + 1 slots, so the last one can take the ETX: "AB" is sent
        ' as 41 42 03.
        ReDim lbSendData2(lbSendData.Length)
        Buffer.BlockCopy(lbSendData, 0, lbSendData2, 0, lbSendData.Length)

        lbSendData2(lbSendData.Length) = 3  'ETX

        'Send===========================
        lsPos = "01"
        pSR.Write(lbSendData2, 0, lbSendData2.Length)
        ' Receive the TcpServer.response.
        ' Buffer to store the response bytes.
        Do
            ' Each read is preceded by a 0.1 s pause.
            Call Pause(0.1)
            lsPos = "02"
            liReadSize = pSR.Read(lbDataToRead, 0, lbDataToRead.Length)
            ' A read of zero bytes means the other side closed; the function returns False and
            ' leaves psReceive unset.
            If liReadSize <= 0 Then
                lsPos = "02.i<=0"
                Exit Function
            End If
            lsPos = "03"
            liPos = Array.IndexOf(lbDataToRead, CByte(3))
            lsPos = "04"
            If (liPos >= 0) Then
                lsPos = "04A"
                'buffer中有找到 0x03 (ETX) 則讀到 liPos 
                'EX:                   0                   liPos
                ' lbDataToRead = {0x41,0x42,0x435,0x03,0x00}
                If liAllSize = 0 Then
                    ' ReDim with liPos gives liPos + 1 slots and liPos bytes are copied, and the
                    ' decode below takes Length - 1 bytes, so the spare slot is dropped: chunk 41
                    ' 42 43 03 gives liPos 3 and "ABC".
                    ReDim lbDataAll(liPos)
                    Buffer.BlockCopy(lbDataToRead, 0, lbDataAll, 0, liPos)
                Else
                    ReDim Preserve lbDataAll(liAllSize + liPos)
                    Buffer.BlockCopy(lbDataToRead, 0, lbDataAll, liAllSize, liPos)
                End If

                If psUTF8MODE = "Y" Then
                    psReceive = System.Text.Encoding.UTF8.GetString(lbDataAll, 0, lbDataAll.Length - 1)
                Else
                    psReceive = System.Text.Encoding.Default.GetString(lbDataAll, 0, lbDataAll.Length - 1)
                End If

                Exit Do
            Else
                lsPos = "04B"
                'buffer中有找ETX沒到,則全部接收
                'EX:                                  liReadSize= 5
                ' lbDataToRead = {0x41,0x42,0x435,0x2E,0x5E}
                If liAllSize = 0 Then
                    ' A chunk without ETX is appended whole, and the array is kept one slot longer
                    ' than the bytes it holds, matching the Length - 1 decode.
                    ReDim lbDataAll(liReadSize)
                    Buffer.BlockCopy(lbDataToRead, 0, lbDataAll, 0, liReadSize)
                Else
                    ReDim Preserve lbDataAll(liAllSize + liReadSize)
                    Buffer.BlockCopy(lbDataToRead, 0, lbDataAll, liAllSize, liReadSize)
                End If
                ' liAllSize counts the bytes already gathered and is the offset for the next
                ' chunk.
                liAllSize = liAllSize + liReadSize
                lsPos = "06"
            End If
        Loop

        SockSendRecv = True

L0:
        On Error Resume Next
        Exit Function

L1:
        ' lsPos tags the step that failed in the log, for example "SockSendRecv02" for a failing
        ' read.
        Call ErrorSave("SockSendRecv" & lsPos, "")
        Resume L0
        Resume Next
    End Function

    ''' <summary>
    ''' Sends psCommand with the same encoding rule as SockSendRecv and reads no reply.
    ''' </summary>
    Public Function SockSendData(ByRef pSR As NetworkStream, psCommand As String, _
                                 Optional psUTF8MODE As String = "N") As Boolean
        Dim lsMsg As String = ""
        Dim lsPos As String = ""
        Dim lbSendData() As Byte
        Dim lbSendData2() As Byte

        On Error GoTo L1

        SockSendData = False

        If psUTF8MODE = "Y" Then
            lbSendData = System.Text.Encoding.Convert(Encoding.Default, System.Text.Encoding.UTF8, System.Text.Encoding.Default.GetBytes(psCommand))
        Else
            lbSendData = System.Text.Encoding.Convert(Encoding.Default, Encoding.Default, System.Text.Encoding.Default.GetBytes(psCommand))
        End If

        ' The extra slot is left at zero, so the write ends with a 0 byte where SockSendRecv puts
        ' ETX: "AB" goes out as 41 42 00.
        ReDim lbSendData2(lbSendData.Length)
        Buffer.BlockCopy(lbSendData, 0, lbSendData2, 0, lbSendData.Length)

        pSR.Write(lbSendData2, 0, lbSendData2.Length)

        SockSendData = True

L0:
        On Error Resume Next
        Exit Function

L1:
        Call ErrorSave("SockSendData", "")
        Resume L0
        Resume Next
    End Function

    ''' <summary>
    ''' 取所有REGEDIT值至檔案
    ''' </summary>
    ''' <param name="pvFileName">檔案</param>
    ''' <remarks></remarks>
    Public Function GetCurrentKeyToFile(pvFileName As String) As Boolean
        Dim key As RegistryKey
        Dim key1 As RegistryKey
        Dim key2 As RegistryKey
        Dim subKeyNames As String()
        Dim subKeyNames1 As String()
        Dim subKeyNames2 As String()

        Dim strLineData As String
        Dim strSubKeyName As String
        Dim strSubKeyName1 As String
        Dim strSubKeyName2 As String

        On Error GoTo L1

        GetCurrentKeyToFile = False

        ' The output file is replaced and written in the system ANSI code page.
        Dim writer As New StreamWriter(pvFileName, False, Encoding.Default)
        ' This key holds what VB's SaveSetting stores, with applications below it, sections below
        ' those and values in each section.
        key = Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\", False)
        subKeyNames = key.GetSubKeyNames()
        For Each strSubKeyName In subKeyNames
            ' The "ID_KIT" application is skipped; each other value becomes one line of
            ' application, section, value name and value, for example SYS,ID,UserID followed by
            ' the stored ID.
            If strSubKeyName <> "ID_KIT" Then
                key1 = key.OpenSubKey(strSubKeyName)
                subKeyNames1 = key1.GetSubKeyNames()
                For Each strSubKeyName1 In subKeyNames1
                    key2 = key1.OpenSubKey(strSubKeyName1)
                    subKeyNames2 = key2.GetValueNames()
                    For Each strSubKeyName2 In subKeyNames2
                        strLineData = strSubKeyName & "," & strSubKeyName1 & "," & strSubKeyName2 & "," & key2.GetValue(strSubKeyName2)
                        writer.WriteLine(strLineData)
                    Next
                Next
            End If
        Next
        GetCurrentKeyToFile = True
L0:
        On Error Resume Next
        ' The writer is closed on both the normal and the error path.
        writer.Close()
        Exit Function
L1:
        Call ErrorSave("bmRegistry_GetCurrentKeyToFile", "")
        Resume L0
        Resume Next
    End Function

    '---------------------------------------------------------------------------
    Public Function CheckIDE() As Boolean
        Dim lsPgm As String = ""
        Dim lsMsg As String = ""

        On Error GoTo L1

        CheckIDE = False

        ' True only while a debugger is attached to the process.
        If Debugger.IsAttached Then
            CheckIDE = True
        End If

L0:
        On Error Resume Next
        Exit Function
L1:
        Call ErrorProc("CheckIDE")
        Resume L0
        Resume Next
    End Function


    Public Sub FlashControl(obj As Control, _
    Optional pFlashCount As Integer = 3)

        Dim i As Integer
        Dim lsColor As Color
        Dim lBtn As Button
        Dim lbButtonStype As Boolean

        On Error Resume Next
        lsColor = obj.BackColor
        lbButtonStype = False
        ' A button drawn with FlatStyle.System ignores BackColor, so it is switched to Standard
        ' for the flash and switched back at the end.
        If TypeOf obj Is Button Then
            lBtn = TryCast(obj, Button)
            If lBtn.FlatStyle = FlatStyle.System Then
                lBtn.FlatStyle = FlatStyle.Standard
                lbButtonStype = True
            End If
        End If
        ' At least two cycles run; each shows white then red for 0.2 s, so the default 3 takes
        ' about 1.2 s before the old color returns.
        If pFlashCount < 2 Then
            pFlashCount = 2
        End If
        For i = 1 To pFlashCount
            obj.BackColor = Color.White
            Pause(0.2)
            DoEvents()
            obj.BackColor = Color.Red
            Pause(0.2)
            DoEvents()
        Next i

        On Error Resume Next
        obj.BackColor = lsColor
        If lbButtonStype Then
            TryCast(obj, Button).FlatStyle = FlatStyle.System
        End If
        Exit Sub
        Call ErrorSave("FlashControl", "")
        Resume Next
    End Sub

    Public Sub DisplblMsg(ByRef pLabel As Label, psMsg As String, _
    Optional piCount As Integer = 0)


        Dim lsPgm As String = ""
        Dim lsErrMsg As String = ""
        Dim lsPreBackcolor As Color
        Dim liBeepCount As Integer
        Dim i As Integer


        On Error GoTo L1

        ' The label turns red for about 0.2 s and then gets its old color back, while the new text
        ' stays; piCount sets how many beeps sound first.
        lsPreBackcolor = pLabel.BackColor
        pLabel.BackColor = Color.Red
        pLabel.Text = psMsg
        If piCount > 0 Then
            For i = 1 To piCount
                Beep()
            Next i
        End If
        DoEvents()
        Pause(0.2)
        pLabel.BackColor = lsPreBackcolor

L0:
        On Error Resume Next
        Exit Sub

L1:
        Call ErrorProc("DisplblMsg")
        Resume L0
        Resume Next
    End Sub

    ''' <summary>
    ''' Each character becomes " &amp;H" and its ANSI code in hex, so "AB" gives " &amp;H41
    ''' &amp;H42" with a leading space.
    ''' </summary>
    Function StrToHex(ByVal Data As String) As String
        Dim dat As String
        StrToHex = ""
        Do Until Data.Length <= 0
            dat = Hex(Asc(Data.Substring(0, 1).ToString))
            Data = Data.Substring(1, Data.Length - 1)
            StrToHex = StrToHex & " &H" & dat
        Loop
    End Function

    Public Function EscP_Open(psPrinterName As String, ByRef phPrinter As IntPtr) As Boolean
        Dim hPrinter As IntPtr
        Dim lsMsg As String = ""
        Dim lsPos As String = ""
        Dim di As DOCINFOW
        Dim liRc As Integer

        On Error GoTo L1

        EscP_Open = False

        ' The RAW data type makes the spooler pass the bytes to the printer unchanged, so ESC/POS
        ' commands reach it as sent.
        di.pDocName = "Esc Print Job"
        di.pDataType = "RAW"
        di.pOutputFile = ""

        ' Open printer, start document, start page; on success the handle comes back with a page
        ' open, and the caller must end it with EscP_Close.
        If OpenPrinter(psPrinterName, hPrinter, 0) Then
            If StartDocPrinter(hPrinter, 1, di) Then
                If Not StartPagePrinter(hPrinter) Then
                    Call EndDocPrinter(hPrinter)
                    GoTo L0
                End If
            Else
                Call ClosePrinter(hPrinter)
                GoTo L0
            End If
        Else
            GoTo L0
        End If

        phPrinter = hPrinter
        EscP_Open = True
L0:
        On Error Resume Next
        Exit Function
L1:
        Call ErrorProc("EscP_Open")
        Resume L0
        Resume Next
    End Function

    Public Sub EscP_Close(phPrinter As IntPtr)
        Dim liRc As Integer
        Dim lbOK As Boolean

        On Error GoTo L1

        '--------------------------------------------------------------------------------------------------
        Call EndPagePrinter(phPrinter)
        Call EndDocPrinter(phPrinter)
        ClosePrinter(phPrinter)

L0:
        On Error Resume Next
        Exit Sub

L1:
        Call ErrorProc("EscP_Close")
        Resume L0
        Resume Next
    End Sub

    Public Sub EscP_Bytes(phPrinter As IntPtr, pbBytes() As Byte)
        Dim dwCount As Integer
        Dim dwWritten As Integer
        Dim liRc As Integer
        Dim lbOK As Boolean

        On Error GoTo L1

        dwCount = pbBytes.Length

        ' WritePrinter takes an unmanaged pointer, so the bytes are copied into global memory,
        ' which is freed right after the write.
        Dim p As IntPtr = Marshal.AllocHGlobal(dwCount)
        Marshal.Copy(pbBytes, 0, p, pbBytes.Length)
        lbOK = WritePrinter(phPrinter, p, dwCount, dwWritten)
        Marshal.FreeHGlobal(p)
        If Not lbOK Then
            liRc = Marshal.GetLastWin32Error()
        End If
L0:
        On Error Resume Next
        Exit Sub

L1:
        Call ErrorProc("EscP_Bytes")
        Resume L0
        Resume Next
    End Sub

    Public Sub EscP_Text(phPrinter As IntPtr, psText As String)
        Dim dwCount As Integer
        Dim dwWritten As Integer
        Dim liRc As Integer
        Dim lbOK As Boolean

        On Error GoTo L1

        ' The text is encoded in the system ANSI code page and sent with no line end, unlike
        ' EscP_Line.
        Dim pbBytes As Byte() = System.Text.Encoding.Default.GetBytes(psText)
        dwCount = pbBytes.Length

        Dim p As IntPtr = Marshal.AllocHGlobal(dwCount)
        Marshal.Copy(pbBytes, 0, p, pbBytes.Length)
        lbOK = WritePrinter(phPrinter, p, dwCount, dwWritten)
        Marshal.FreeHGlobal(p)
        If Not lbOK Then
            liRc = Marshal.GetLastWin32Error()
        End If
L0:
        On Error Resume Next
        Exit Sub

L1:
        Call ErrorProc("EscP_Text")
        Resume L0
        Resume Next
    End Sub

    Public Sub EscP_Line(phPrinter As IntPtr, psText As String)
        Dim dwCount As Integer
        Dim dwWritten As Integer
        Dim liRc As Integer
        Dim lbOK As Boolean

        On Error GoTo L1
        ' CR LF is appended before encoding, so each call prints one line.
        Dim pbBytes As Byte() = System.Text.Encoding.Default.GetBytes(psText & vbCrLf)
        dwCount = pbBytes.Length

        Dim p As IntPtr = Marshal.AllocHGlobal(dwCount)
        Marshal.Copy(pbBytes, 0, p, pbBytes.Length)
        lbOK = WritePrinter(phPrinter, p, dwCount, dwWritten)
        Marshal.FreeHGlobal(p)
        If Not lbOK Then
            liRc = Marshal.GetLastWin32Error()
        End If
L0:
        On Error Resume Next
        Exit Sub

L1:
        Call ErrorProc("EscP_Line")
        Resume L0
        Resume Next
    End Sub

    '--------------------------------------------------------------------
    ' EscSetSpace: 設定行高及字間距 on a handle from EP_Open.
    ' Line height ESC 3 70 and character spacing FS S 0 1 + ESC SP 1, the values the slips send
    ' elsewhere (TM_LPTCheck, PrintOrderESC), built by EPSON_TM.
    ' The handle says the route: 0 is an IP printer (EP_Open buffers its bytes in mbaEP_Buf until
    ' EP_Close), a handle that answers GetCommTimeouts is a COM/LPT port, any other is a spooler job.
    '--------------------------------------------------------------------
    Public Sub EscSetSpace(phPrinter As IntPtr)
        Dim pbBytes() As Byte
        Dim lpCommTimeouts As COMMTIMEOUTS
        Dim i As Integer

        On Error GoTo L1

        pbBytes = Add_Array(BCMD_SetLineSpace(70), BCMD_SetCharSpace(1))
        If phPrinter = IntPtr.Zero Then
            ' The buffer grows by the command's length and the bytes go at its old end: with 10
            ' buffered bytes and a 5-byte command, ReDim Preserve to 14 gives 15 slots and the
            ' copy starts at index 10.
            i = mbaEP_Buf.Length
            ReDim Preserve mbaEP_Buf(i + pbBytes.Length - 1)
            pbBytes.CopyTo(mbaEP_Buf, i)
        ElseIf GetCommTimeouts(phPrinter, lpCommTimeouts) Then
            PortPut(phPrinter, pbBytes)
        Else
            EscP_Bytes(phPrinter, pbBytes)
        End If
L0:
        On Error Resume Next
        Exit Sub

L1:
        Call ErrorProc("EscSetSpace")
        Resume L0
    End Sub

    '--------------------------------------------------------------------
    ' EP_SetSpace: 設定行高及字間距 (the same bytes as EscSetSpace) through EP_Put, which knows from
    ' the printer name whether it is a COM/LPT port, an IP printer or a spooler printer.
    '--------------------------------------------------------------------
    Public Function EP_SetSpace(psPrinter As String, piPtr As IntPtr) As Boolean
        Return EP_Put(psPrinter, piPtr, Add_Array(BCMD_SetLineSpace(70), BCMD_SetCharSpace(1)))
    End Function

End Module
