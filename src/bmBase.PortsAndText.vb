' Shared helpers for serial and parallel port I/O through Win32 handles, byte-counted fixed-length
' text, INI access, SQL literal quoting, date formatting and start-up setup of global file paths.
' Ports follow a handle lifecycle: PortOpen hands back a configured handle through its ByRef
' argument, PortPut and PortRead take that handle, and PortClose releases it. InitGlobal has to
' run first, because it sets gINIFile for the getIni and putIni overloads that take no file name.
' It also loads LLID, gCalendar and gDateSep, which _T, QuotDate and DateAddSep read. Option
' Compare Text makes string = and <> tests here case-insensitive, so "com1" passes the COM test
' and "to_date" matches TO_DATE.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports System.Text
Imports Microsoft.VisualBasic.Constants
Imports System.Windows.Forms

Partial Module bmBase
    ''' <summary>
    ''' Returns the first piLen characters; a zero or negative length gives "", and Mid clips a
    ''' length past the end, so LeftFS("abc", 5) gives "abc". A runtime error goes to ErrorSave and
    ''' leaves the result as Nothing.
    ''' </summary>
    Public Function LeftFS(ByVal psString As String, _
                      ByVal piLen As Integer) As String
10:        On Error GoTo ErrorHandler
20:        If piLen <= 0 Then
30:            LeftFS = ""
40:        Else
50:            LeftFS = Mid(psString, 1, piLen)
60:        End If
' Resume ErrorExit clears the error state and continues here, so the function returns instead of
' rethrowing.
ErrorExit:
70:        On Error Resume Next
80:        Exit Function
ErrorHandler:
90:        ErrorSave("LeftFS")
100:       Resume ErrorExit
110:   End Function

    ' Returns the last piLen characters, starting at Len + 1 - piLen: for "abcdef" with piLen 2
    ' that is 7 - 2 = 5, giving "ef". A length beyond the string returns it whole, because a start
    ' below 1 would make Mid raise an error.
    Public Function RightFS(ByVal psString As String, _
                       ByVal piLen As Integer) As String
10:        On Error GoTo ErrorHandler
20:        If piLen <= 0 Then
30:            RightFS = ""
40:        Else
50:            If piLen > Len(psString) Then
60:                RightFS = psString
70:            Else
80:                RightFS = Mid(psString, Len(psString) + 1 - piLen, piLen)
90:            End If
100:       End If
ErrorExit:
110:       On Error Resume Next
120:       Exit Function

ErrorHandler:
130:       ErrorSave("RightFS")
140:       Resume ErrorExit
150:   End Function
    '------------------------------------------
    '開啟RS232串列埠，傳回已開啟的Port名
    '參數說明：
    ' psPort    :Com或Lpt的名稱(Input)
    ' piBaudRate:傳輸速度(Input)
    '             預設為 9600,其它：300,..4800,19200,57600,115000
    ' piParity  :同位元(Input)
    '             0=無,1=奇數,2=偶數
    ' piPtr     :串列埠Port的Handler(Output)
    '             這個值在後續IO必須要用到，另外關閉Port時要指定這個參數
    ' Return    :傳回True成功，False失敗
    '------------------------------------------
    Public Function PortOpen(ByVal psPort As String, _
                            ByRef piPtr As IntPtr, _
                            Optional ByVal piBaudRate As Integer = 9600, _
                            Optional ByVal piParity As Integer = 0, _
                            Optional ByVal piTimeOut As Integer = 1000, _
                            Optional ByVal piDataBits As Integer = 8) As Boolean
        '----------------------------------
        'Com or Lpt
        '========================================================
        Dim lpDcb As DCB
        ' Configures the COM port in a fixed order: open, read the DCB, change it, write it back,
        ' then set timeouts. Each failed step throws to the Catch, so piPtr only receives the
        ' handle when every step has succeeded.
        Dim lpCommTimeouts As COMMTIMEOUTS
        Dim liResult As Integer
        Dim lbResult As Boolean
        ' Starts at -1, the Win32 invalid-handle value, so a failure before CreateFile returns
        ' leaves nothing for the Finally block to close.
        Dim lnOutPtr As IntPtr = -1
        Dim lbReturn As Boolean = False
        Dim loEx As Exception
        psPort = UCase(psPort)
        ' Cleared first, so the caller sees 0 on every failure path.
        piPtr = 0
        ''--------------------------------------------------------------------------------
        '參考
        'http://www.pinvoke.net/default.aspx/kernel32.CreateFile
        'http://msdn.microsoft.com/en-us/library/aa363729(VS.85).aspx
        ''--------------------------------------------------------------------------------
        If Left(psPort, 3) = "COM" Then
            Try
                ' Share mode 0 opens the device exclusively with read and write access, and
                ' OPEN_EXISTING makes an unknown port name fail rather than create a file.
                lnOutPtr = CreateFile(psPort, GENERIC_READ Or GENERIC_WRITE, 0, IntPtr.Zero, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, IntPtr.Zero)
                If lnOutPtr.ToInt32() = INVALID_HANDLE_VALUE Then
                    Throw New CommException("Com Port Open Error!!" & psPort)
                End If
                ' The current DCB is read first, so fields not set below, such as flow control,
                ' keep the driver's values; only baud rate, data bits, parity and stop bits are
                ' overwritten.
                lbResult = GetCommState(lnOutPtr, lpDcb)
                If Not lbResult Then
                    Throw New CommException("COM Port State Error!!" & psPort)
                End If
                lpDcb.BaudRate = piBaudRate
                lpDcb.ByteSize = piDataBits
                ' Only the no, even and odd parity codes pass through; any other value falls back
                ' to no parity.
                Select Case piParity
                    Case NOPARITY
                        lpDcb.Parity = NOPARITY
                    Case EVENPARITY
                        lpDcb.Parity = EVENPARITY
                    Case ODDPARITY
                        lpDcb.Parity = ODDPARITY
                    Case Else
                        lpDcb.Parity = NOPARITY
                End Select
                ' Stop bits are always one; there is no parameter for them.
                lpDcb.StopBits = ONESTOPBIT
                lbResult = SetCommState(lnOutPtr, lpDcb)
                If Not lbResult Then
                    Throw New CommException("Unable to reconfigure COM1")
                End If
                lbResult = GetCommTimeouts(lnOutPtr, lpCommTimeouts)
                If Not lbResult Then
                    Throw New CommException("Unable to retrieve current time-out settings")
                End If
                ' With the interval timeout and read multiplier at 0, ReadFile waits at most
                ' piTimeOut ms in total, whatever the requested size, and returns what has
                ' arrived; the default 1000 caps each read at one second. All-zero write timeouts
                ' mean WriteFile uses no timeout.
                lpCommTimeouts.ReadIntervalTimeout = 0
                lpCommTimeouts.ReadTotalTimeoutConstant = piTimeOut       ' Wait for piTimeOut ms before giving up on ReadFile
                lpCommTimeouts.ReadTotalTimeoutMultiplier = 0
                lpCommTimeouts.WriteTotalTimeoutConstant = 0      ' Don't need to wait for WriteFile, Parallel port is slow enough
                lpCommTimeouts.WriteTotalTimeoutMultiplier = 0
                ' A SetCommTimeouts failure is not an exception: lbReturn stays False and Exit Try
                ' still runs Finally, which closes the handle.
                If Not SetCommTimeouts(lnOutPtr, lpCommTimeouts) Then
                    lbReturn = False
                    Exit Try
                End If
                piPtr = lnOutPtr
                lbReturn = True
                Exit Try
            Catch loEx
                ErrorSave("PortOpen")
                lbReturn = False
            Finally
                ' Closes the handle on every failure, including exceptions, so a failed open never
                ' keeps the port. On success the caller owns the handle and must release it with
                ' PortClose.
                If Not lbReturn AndAlso lnOutPtr.ToInt32() <> INVALID_HANDLE_VALUE Then CloseHandle(lnOutPtr)
            End Try
            Return lbReturn
        End If
        'Lpt --
        Try
            ' Any name not starting with COM, such as LPT1, gets no DCB setup, only timeouts. Its
            ' read timeout is a fixed 1000 ms, so piTimeOut, piBaudRate, piParity and piDataBits
            ' have no effect on this path.
            lnOutPtr = CreateFile(psPort, GENERIC_READ Or GENERIC_WRITE, 0, _
            IntPtr.Zero, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, IntPtr.Zero)
            If lnOutPtr.ToInt32() = INVALID_HANDLE_VALUE Then
                Throw New CommException("LPT Port Open Error!!" & psPort)
            End If
            lbResult = GetCommTimeouts(lnOutPtr, lpCommTimeouts)
            If Not lbResult Then
                Throw New CommException("Unable to retrieve current time-out settings")
            End If
            lpCommTimeouts.ReadIntervalTimeout = 0
            lpCommTimeouts.ReadTotalTimeoutConstant = 1000       ' Wait for 1 second before giving up on ReadFile
            lpCommTimeouts.ReadTotalTimeoutMultiplier = 0
            lpCommTimeouts.WriteTotalTimeoutConstant = 0      ' Don't need to wait for WriteFile, Parallel port is slow enough
            lpCommTimeouts.WriteTotalTimeoutMultiplier = 0
            If Not SetCommTimeouts(lnOutPtr, lpCommTimeouts) Then
                lbReturn = False
                Exit Try
            End If
            piPtr = lnOutPtr
            lbReturn = True
        Catch loEx
            ErrorSave("PortOpen")
            lbReturn = False
        Finally
            If Not lbReturn AndAlso lnOutPtr.ToInt32() <> INVALID_HANDLE_VALUE Then CloseHandle(lnOutPtr)
        End Try
        Return lbReturn
    End Function
    '----------------------------------------
    '關閉Com Port
    '----------------------------------------
    Public Function PortClose(ByVal piHandler As IntPtr) As Boolean
        ' Returns CloseHandle's result; runtime errors are suppressed, and the function then
        ' returns False.
        On Error Resume Next
        Return CloseHandle(piHandler)
    End Function
    'Port傳送資料
    Public Function PortPut(ByVal pHandler As IntPtr, ByVal psText As String) As Boolean
        On Error GoTo ErrorHandler
        Dim buffer() As Byte
        Dim liLen As Integer
        Dim lbRet As Boolean = False
        ' Converts the text with the system default ANSI code page, so the bytes sent can
        ' outnumber psText.Length when double-byte characters are present. True means only that no
        ' runtime error occurred; the result in bSuccess and the count in liLen do not change it.
        buffer = System.Text.Encoding.Default.GetBytes(psText)
        Dim bSuccess As Boolean = WriteFile(pHandler, _
         buffer, buffer.Length, liLen, IntPtr.Zero)
        lbRet = True
ErrorExit:
        On Error Resume Next
        Return lbRet
ErrorHandler:
        ErrorSave("PortPut_String")
        Resume ErrorExit
    End Function

    ''' <summary>
    ''' Sends the bytes unchanged; a Nothing array raises an error at pArray.Length, which goes to
    ''' ErrorSave and returns False.
    ''' </summary>
    Public Function PortPut(ByVal pHandler As IntPtr, ByVal pArray() As Byte) As Boolean
        On Error GoTo ErrorHandler
        Dim liLen As Integer
        Dim lbRet As Boolean = False
        Dim bSuccess As Boolean = WriteFile(pHandler, _
         pArray, pArray.Length, liLen, IntPtr.Zero)
        lbRet = True
ErrorExit:
        On Error Resume Next
        Return lbRet
ErrorHandler:
        ErrorSave("PortPut_Byte")
        Resume ErrorExit
    End Function

    ''' <summary>
    ''' Makes one ReadFile call of up to piBufSize bytes, which returns early when the timeout set
    ''' in PortOpen expires. piReadLen gets the actual count, and True needs at least one byte.
    ''' Array.Copy writes into the caller's paReadByte, which must already hold at least that many
    ''' bytes, or the error path returns False.
    ''' </summary>
    Public Function PortRead(ByVal pHandler As IntPtr, _
                ByRef paReadByte() As Byte, _
                Optional ByVal piBufSize As Integer = _
                1024, Optional ByRef piReadLen As Integer = 0) As Boolean
        On Error GoTo ErrorHandler
        ' The buffer to which data will be read.
        Dim buffer() As Byte  '1024
        Dim liLen As Integer
        Dim li As Integer
        Dim lbReturn As Boolean = False
        li = piBufSize
        ' VB arrays are zero-based with an inclusive upper bound, so ReDim to li - 1 gives exactly
        ' li bytes: 1024 gives indexes 0 to 1023.
        ReDim buffer(li - 1)
        Dim bSuccess As Boolean = ReadFile(pHandler, buffer, li, liLen, IntPtr.Zero)
        piReadLen = liLen
        If liLen < 1 Then
        Else
            Array.Copy(buffer, paReadByte, liLen)
            lbReturn = True
        End If
ErrorExit:
        On Error Resume Next
        Return lbReturn
ErrorHandler:
        ErrorSave("PortRead")
        Resume ErrorExit
    End Function

    ''' <summary>
    ''' Same single read as the byte overload, but it decodes only the first liLen bytes with the
    ''' default ANSI code page. psReadText keeps its old value when nothing arrives.
    ''' </summary>
    Public Function PortRead(ByVal pHandler As IntPtr, _
                ByRef psReadText As String, _
                Optional ByVal piBufSize As Integer = _
                1024, Optional ByRef piReadLen As Integer = 0) As Boolean
        On Error GoTo ErrorHandler
        Dim buffer() As Byte
        Dim liLen, i As Integer
        Dim lbReturn As Boolean = False
        i = piBufSize
        ReDim buffer(i - 1)
        Dim bSuccess As Boolean = ReadFile(pHandler, buffer, i, liLen, IntPtr.Zero)
        piReadLen = liLen
        If liLen < 1 Then
        Else
            WriteLog("BytesRead:" & liLen)
            ' HexDumpA receives the whole piBufSize buffer, so bytes past liLen are the zero fill
            ' left by ReDim.
            WriteLog("Hex:" & HexDumpA(buffer, 10, " "))

            psReadText = System.Text.Encoding.Default.GetString(buffer, 0, liLen)

            lbReturn = True
        End If
ErrorExit:
        On Error Resume Next
        Return lbReturn
ErrorHandler:
        ErrorSave("PortRead")
        Resume ErrorExit
    End Function

    '-----------------------------------------------------------
    '以下是一些Utility Function
    '1.OpenTxtFile
    '2.CmdRunRead
    '3.LoadImageFromFile

    '開啟文字檔，使用Notepad
    Public Sub OpenTxtFile(ByVal psFileName As String)
        ' A missing file shows a translated message and returns. Otherwise Notepad starts with the
        ' path as its argument, and the call does not wait for Notepad to close.
        On Error GoTo ErrorHandler
        Dim lsMsg As String

        If Not FileExists(psFileName) Then
            lsMsg = _T("檔案找不到") & ":" & psFileName
            MessageBox.Show(lsMsg)
            Exit Sub
        End If

        Process.Start("Notepad.Exe", psFileName)

ErrorExit:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ErrorProc("OpenTxtFile")
        Resume ErrorExit
    End Sub

    'CmdRunRead
    'DOS的RUN程式可提供回傳資料,原來的MyRun或VBRUN只能叫給結束
    '此Function可以收到回應值
    'process.startinfo.createnowindow
    Public Function CmdRunRead(ByVal psCmd As String) As String
        ' Runs psCmd by writing it to the standard input of a hidden cmd.exe and returns
        ' everything that shell writes to standard output. Standard error is not redirected, so it
        ' is not part of the result. A failure goes to ErrorProc and returns Nothing.
        On Error GoTo ErrorHandler
        Dim loProcess As Process = New Process
        Dim loSr As StreamWriter
        loProcess.StartInfo.UseShellExecute = False
        loProcess.StartInfo.RedirectStandardInput = True
        loProcess.StartInfo.RedirectStandardOutput = True
        loProcess.StartInfo.FileName = "cmd.exe"
        loProcess.StartInfo.CreateNoWindow = True
        loProcess.Start()
        loSr = loProcess.StandardInput
        loSr.WriteLine(psCmd)
        ' Closing standard input ends the shell after the command; without it, ReadToEnd would
        ' never see end-of-stream.
        loSr.Close()
        ' Output is drained before WaitForExit, so the child cannot block on a full output pipe
        ' while this thread waits for it to exit.
        Dim strResults As String = loProcess.StandardOutput.ReadToEnd
        loProcess.WaitForExit()
        loProcess.Close() 'Thread is finished
        Return strResults
ErrorExit:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("CmdRunRead")
        Resume ErrorExit
    End Function


    '載入圖檔
    Public Function LoadImageFromFile(ByVal psFileName As String) As Image
        ' Copies the file into a MemoryStream and closes the file before building the Image, so
        ' the file is not held open while the Image is in use. Image.FromStream needs its stream
        ' for the image's lifetime, and the in-memory copy stays reachable through it. Position is
        ' reset because CopyTo leaves the stream at its end.
        On Error GoTo ErrorHandler
        Dim lfs As FileStream
        Dim limg As Image
        lfs = New FileStream(psFileName, FileMode.Open, FileAccess.Read)
        Dim lms As New MemoryStream()
        lfs.CopyTo(lms)
        lfs.Close()
        lms.Position = 0
        limg = Image.FromStream(lms)
        Return limg
ErrorExit:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("LoadImageFromFile")
        Resume ErrorExit
    End Function
    ''' <summary>
    ''' Empty template of the error pattern used here: On Error jumps to ErrorHandler, which reports
    ''' the routine name and resumes at ErrorExit to leave.
    ''' </summary>
    Private Sub ProtoSub()
        On Error GoTo ErrorHandler

ErrorExit:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("ProtoSub")
        Resume ErrorExit
    End Sub

    '檢查是否為除錯模式
    Public Function CheckDebugMode() As Boolean
        ' Always returns False.
        Dim lbRet As Boolean = False
        Return lbRet
    End Function
    Private Function TestDebugMode(ByRef pbInIde As Boolean) As String
        pbInIde = True
        Return _T("在IDE環境執行中")
    End Function


    '如果檔案超過piChkSize KB,則改名bak檔
    'Range: 1 MB = 2^20 Byte = 1024 KB = 1024 * 1024 Byte
    Public Sub ClearFile(ByVal psFile As String, _
        Optional ByVal piChkSize As Integer = 1024)
        ' Moves the file to a .bak name in the same folder once it reaches piChkSize KB. With the
        ' default 1024, the threshold is 1024 * 1024 = 1,048,576 bytes: a file of exactly that
        ' size is moved, and one byte less is left alone. piChkSize * 1024 is Integer arithmetic,
        ' so values above 2,097,151 overflow into the error handler.
        On Error GoTo ErrorHandler
        Dim lsBak, lsMsg As String
        Dim llSize As Long
        Dim loFile As System.IO.FileInfo
        '如果改名檔已存在,則先刪除它,以免改名失敗
        lsBak = GetFileNameNoExt(psFile) & "_" & GetFileExt(psFile) & ".bak"
        lsBak = GetPath(psFile) & "\" & lsBak
        If Not System.IO.File.Exists(psFile) Then Exit Sub
        loFile = New FileInfo(psFile)
        llSize = loFile.Length
        If llSize < piChkSize * 1024 Then Exit Sub
        WriteText("ClearFile:" & psFile, "C:\APClient\LogC.txt", Nothing)
        ' An existing backup is deleted first, because File.Move fails when the destination
        ' exists; only one earlier generation is kept.
        If FileExists(lsBak) Then
            System.IO.File.Delete(lsBak)
            DoEvents()
        End If
        System.IO.File.Move(psFile, lsBak)
ErrorExit:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ' Errors here are written with WriteText to the same fixed log file used above, not passed
        ' to ErrorProc.
        lsMsg = "[ClearFile]" & Err.Source & "/" & Err.Erl & vbCrLf
        lsMsg &= "Err No: " & Err.Number & " => " & Err.Description

        WriteText(lsMsg, "C:\APClient\LogC.txt", Nothing)
        Resume ErrorExit
    End Sub

    Public Sub InitFormText(ByRef fm As Form)
    End Sub

    '初始一些Global項目
    Public Sub InitGlobal(Optional ByVal psIniFile As String = "", _
                Optional ByVal psPath As String = "")
        ' Builds the INI, log and error file names from the executing assembly's file name without
        ' extension. For App.exe with no arguments, they are ..\DAT\App.INI, ..\LOG\App.LOG and
        ' ..\LOG\App.ERR relative to App.Path. A psPath puts all three directly in that folder,
        ' and a psIniFile replaces only the INI name.
        Dim lsIniFile, lsPath As String
        Dim lsAppEXE As String
        lsPath = App.Path
        lsAppEXE = Process.GetCurrentProcess.ProcessName
        lsAppEXE = Reflection.Assembly.GetExecutingAssembly().Location
        lsAppEXE = System.IO.Path.GetFileNameWithoutExtension(lsAppEXE)
        If psIniFile = "" Then
            lsIniFile = lsAppEXE & ".INI"
        Else
            lsIniFile = psIniFile
        End If
        If psPath = "" Then
            gINIFile = lsPath & "\..\DAT\" & lsIniFile
            gLOGFile = lsPath & "\..\LOG\" & lsAppEXE & ".LOG"
            gERRFile = lsPath & "\..\LOG\" & lsAppEXE & ".ERR"
        Else
            gINIFile = psPath & "\" & lsIniFile
            gLOGFile = psPath & "\" & lsAppEXE & ".LOG"
            gERRFile = psPath & "\" & lsAppEXE & ".ERR"
        End If
        ' Log rotation runs before any setting is read: the log at 2048 KB and the error file at
        ' 1024 KB.
        ClearFile(gLOGFile, 2048)
        ClearFile(gERRFile, 1024)
        ' LLID decides whether _T converts text. When the INI has none, a zh-CN culture sets it to
        ' GB, and any other culture leaves it empty.
        LLID = getIni("PARAM", "LLID")
        If LLID = "" Then
            Dim loCI As System.Globalization.CultureInfo
            loCI = System.Globalization.CultureInfo.CurrentCulture
            Select Case loCI.Name
                Case "zh-CN"
                    LLID = "GB"
            End Select
        End If
        ' Errors in the steps above propagate to the caller; only the steps from here on are
        ' routed to ErrorProc.
        On Error GoTo ErrorHandler
        Dim lsName, lsSurName As String
        lsName = ""
        lsSurName = ""

        gCustName = getIni("PARAM", "CustName")
        gCorpName = getIni("PARAM", "CorpName")
        gLogoFile = getIni("PARAM", "LogoFile")
        gCalendar = getIni("PARAM", "Calendar")
        gDateSep = getIni("PARAM", "DateSep")
        ' Defaults are yyyy/MM/dd, "/" and #,##0. .NET date formats need lower-case y and d, while
        ' MM must stay upper-case for months, so "YYYY/MM/DD" becomes "yyyy/MM/dd".
        If gCalendar = "" Then gCalendar = "yyyy/MM/dd"
        If gDateSep = "" Then gDateSep = "/"
        gCalendar = Replace(gCalendar, "YYYY", "yyyy", 1, -1, CompareMethod.Text)
        gCalendar = Replace(gCalendar, "DD", "dd", 1, -1, CompareMethod.Text)
        gAmtFmt = getIni("PARAM", "AmtFmt")
        If gAmtFmt = "" Then gAmtFmt = "#,##0"
        ' Dash settings are rewritten in the INI, not just in memory. A DateSep of "-" becomes
        ' "/", and a Calendar with "-" after its first character becomes yyyy/MM/dd; a dash at
        ' position 1 fails the InStr > 1 test and is kept.
        If LLID = "" Then   '因為Cliwebcab.dll中Locale="MM/DD/YYYY"
            If gDateSep = "-" Then
                gDateSep = "/"
                putIni("PARAM", "DateSep", gDateSep)
            End If
            If InStr(gCalendar, "-") > 1 Then
                gCalendar = "yyyy/MM/dd"
                putIni("PARAM", "Calendar", gCalendar)
            End If
        End If
ErrorExit:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("InitGlobal")
        Resume ErrorExit
    End Sub

    '初始化所有的Control標題文字
    '如果第2個參數為True，則使用Caption的文字進行取代
    Public Sub initCaption(ByRef container As Control, _
                           Optional ByVal pbUseCaptionFile As Boolean = False)
        ' Walks the container's children by the first three letters of their names, and children
        ' with any other prefix are skipped. cmd, btn and chk controls can take a caption from
        ' Caption.txt beside the application when pbUseCaptionFile is True. "_X_" hides the
        ' control, any other value replaces its text, and an empty value falls back to _T of the
        ' current text. pnl and tab children are only recursed into, while pag and gbx children
        ' are translated and then recursed into.
        Dim loControl As Control
        Dim lsType, lsCaption As String
        On Error GoTo ErrorHandler
        container.Text = _T(container.Text)
        For Each loControl In container.Controls
            lsCaption = ""
            Select Case LCase(LeftFS(loControl.Name, 3))
                Case "cmd", "btn", "chk"
                    If pbUseCaptionFile Then
                        lsCaption = getIni(App.Path & "\Caption.txt", "PARAM", loControl.Name)
                        If loControl.Name = "cmdTakeOut" Then
                        End If
                    End If
                    If lsCaption = "" Then
                        lsCaption = _T(loControl.Text)
                        If Not lsCaption = "" Then loControl.Text = lsCaption
                        '找不到時不改變
                    Else
                        If lsCaption = "_X_" Then   'sysFuncCaption已有,但不需顯示
                            loControl.Visible = False
                        Else
                            loControl.Text = lsCaption
                        End If
                    End If
                Case "lbl", "txt"
                    lsCaption = _T(loControl.Text)
                    If Not lsCaption = "" Then loControl.Text = lsCaption
                    '找不到時不改變

                Case "pnl"
                    initCaption(loControl, pbUseCaptionFile)
                Case "tab"
                    initCaption(loControl, pbUseCaptionFile)
                Case "pag", "gbx"
                    lsCaption = _T(loControl.Text)
                    If Not lsCaption = "" Then loControl.Text = lsCaption
                    initCaption(loControl, pbUseCaptionFile)

            End Select
        Next

ErrorExit:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorSave("initCaption")
        Resume ErrorExit
    End Sub


    ''' <summary>
    ''' Replaces each %% with psParam1, so _T("Count %%", "5") gives "Count 5", and the empty
    ''' default removes %%. When LLID is GB in any case, the text is converted to Simplified Chinese
    ''' with locale 2052. LLID must not be Nothing, because ToUpper is called on it.
    ''' </summary>
    Public Function _T(ByVal psMsg As String, Optional ByVal psParam1 As String = "") As String
        psMsg = Replace(psMsg, "%%", psParam1, 1, -1, CompareMethod.Text)
        If LLID.ToUpper = "GB" Then
            psMsg = StrConv(psMsg, vbSimplifiedChinese, 2052)
        End If
        Return psMsg
    End Function

    Public Function AppPath() As String
        Return Application.StartupPath
    End Function

    Public Function FileExists(ByVal psFile As String) As Boolean
        Return My.Computer.FileSystem.FileExists(psFile)
    End Function

    Public Function DirExists(ByVal psDir As String) As Boolean
        Return My.Computer.FileSystem.DirectoryExists(psDir)
    End Function

    ''' <summary>
    ''' Strips the folder and only the last extension: "C:\a\b.tar.gz" has Name "b.tar.gz" and
    ''' Extension ".gz", so 8 - 3 = 5 characters give "b.tar". An empty name returns "".
    ''' </summary>
    Public Function GetFileNameNoExt(ByVal psFileName As String)
        If psFileName = "" Then Return ""
        Dim loFI As System.IO.FileInfo
        Dim lsFileName, lsExt As String
        loFI = New FileInfo(psFileName)
        lsExt = loFI.Extension
        lsFileName = loFI.Name
        Return Mid(lsFileName, 1, lsFileName.Length - lsExt.Length)
    End Function
    '----------------------------
    'support function - Begin
    '---------------------------------------------------------

    Public Function getIni(ByVal psSection As String, ByVal psKey As String) As String
        Return getIni(gINIFile, psSection, psKey)
    End Function

    Public Function getIni(ByVal psKey As String) As String
        Return getIni(gINIFile, "PARAM", psKey)
    End Function
    'For Windows INI file
    Public Function getIni(ByVal psIniFile As String, ByVal psSection As String, ByVal psKey As String) As String
        ' With the empty default, a missing file, section or key returns "". The buffer holds 255
        ' characters, so longer values come back truncated. Errors are suppressed.
        On Error Resume Next
        Const LEN_RETURN_VALUE = 255
        Dim sStr As New System.Text.StringBuilder(LEN_RETURN_VALUE)
        Dim lsDefault As String = ""
        Dim lInt32 As Integer
        lInt32 = GetPrivateProfileString(psSection, psKey, lsDefault, sStr, LEN_RETURN_VALUE, psIniFile)
        Return sStr.ToString()
    End Function

    ''' <summary>
    ''' WritePrivateProfileString creates the file, section or key when needed; its result is not
    ''' used.
    ''' </summary>
    Public Sub putIni(ByVal psSection As String, ByVal psKey As String, ByVal psValue As String)
        Dim lInt32 As Long
        lInt32 = WritePrivateProfileString(psSection, psKey, psValue, gINIFile)
    End Sub

    Public Sub putIni(ByVal psKey As String, ByVal psValue As String)
        Dim lInt32 As Long
        lInt32 = WritePrivateProfileString("PARAM", psKey, psValue, gINIFile)
    End Sub
    Public Sub putIni(ByVal psInifile As String, ByVal psSection As String, ByVal psKey As String, ByVal psValue As String)
        Dim lInt32 As Long
        lInt32 = WritePrivateProfileString(psSection, psKey, psValue, psInifile)
    End Sub
    '-------------------------------end


    '---------------------------------------------------------------

    Public Function FileSize(ByVal psFile As String) As Long
        ' An empty name returns 0 before FileInfo is built.
        Dim lFileInfo As FileInfo
        If psFile = "" Then Return 0
        lFileInfo = My.Computer.FileSystem.GetFileInfo(psFile)
        Return FileSize(lFileInfo)
    End Function

    ''' <summary>
    ''' Returns the size in whole thousands of bytes, truncated: 2,500 bytes gives 2 and 999 gives
    ''' 0. A missing file gives 0.
    ''' </summary>
    Public Function FileSize(ByVal pFile As FileInfo) As Long
        If Not pFile.Exists Then Return 0
        Return Int(pFile.Length / 1000)
    End Function

    '定長度字串處理
    'Main Concept:
    '1.如果沒有足長度,往左/右增加空白字
    '2.如果有超過時,則捨去
    '3.如果想改變後面空白,其它填入字取代，因為要作為檔案名稱使用時，空白會有問題
    Public Function FixLenRight(ByVal psText As String, _
                        ByVal piLen As Integer) As String
        ' Pads in front of the text, which right-aligns it, with widths counted in ANSI bytes.
        Return FixLenString(psText, piLen, True)
    End Function
    ''' <summary>
    ''' Right-aligns with zero fill: ("42", 5) gives "00042".
    ''' </summary>
    Public Function FixLenRightWith0(ByVal psText As String, _
                        ByVal piLen As Integer) As String
        Return FixLenString(psText, piLen, True, "0")
    End Function
    ''' <summary>
    ''' Pads after the text, which left-aligns it.
    ''' </summary>
    Public Function FixLenLeft(ByVal psText As String, _
                        ByVal piLen As Integer) As String
        Return FixLenString(psText, piLen, False)
    End Function

    Public Function FixLenCenter(ByVal psText As String, _
                        ByVal piLen As Integer) As String
        ' Centres by byte length and puts the odd byte on the right: 3 bytes in 8 leaves 5 spare,
        ' Int(5 / 2) = 2 before and 3 after. Text longer than piLen is handed to CutField instead.
        Dim lsResult As String
        Dim liLen As Integer
        On Error GoTo ErrorHandler
        lsResult = ""
        Dim liL As Integer = LenB(psText)
        If piLen < liL Then
            '此時只好截掉
            lsResult = CutField(psText, 1, piLen)
        Else
            Dim liRest As Integer = piLen - liL
            liLen = Int(liRest / 2)
            lsResult = Space(liLen) & psText & Space(liRest - liLen)
        End If
ErrorExit:
        On Error Resume Next
        Return lsResult
ErrorHandler:
        ErrorProc("FixLenCenter")
        Resume ErrorExit
    End Function
    'Main Concept
    'support string and number both
    'PadLeft, PadRight
    'So, here we use the Encoding.Unicode 效能比較好
    Private Function FixLenString(ByVal psText As String,
        ByVal piLen As Integer,
        Optional ByVal pbRight As Boolean = True,
        Optional ByVal psChar As String = " ") As String
        ' Widths are counted in bytes of the system default ANSI code page, so the result fits a
        ' byte-counted field. Empty text yields piLen fill characters. Shorter text is padded with
        ' psChar, in front when pbRight is True and behind otherwise: "AB" in 5 with pbRight gives
        ' "   AB".
        Dim loWordByte() As Byte
        Dim loByte() As Byte
        Dim liLen As Integer
        If psText = "" Then
            Return New String(psChar, piLen)
        End If
        loWordByte = System.Text.Encoding.Unicode.GetBytes(psText)
        loByte = System.Text.Encoding.Convert(
            System.Text.Encoding.Unicode,
            System.Text.Encoding.Default, loWordByte)
        liLen = loByte.Length
        If liLen <= piLen Then
            Dim lsResult = New String(psChar, piLen - liLen)
            If pbRight Then
                Return lsResult & psText
            Else
                Return psText & lsResult
            End If
        Else
            '當超過長度時,例如口號在程式，但規格少一點
            Dim liChars As Integer = psText.Length
            Do While LenB(Left(psText, liChars)) > piLen
                liChars -= 1
            Loop
            ReDim Preserve loByte(LenB(Left(psText, liChars)) - 1)
            loWordByte = System.Text.Encoding.Convert(
                System.Text.Encoding.Default,
                System.Text.Encoding.Unicode, loByte)
            Return FixLenString(System.Text.Encoding.Unicode.GetString(loWordByte), piLen, pbRight, psChar)
        End If
    End Function

    ''' <summary>
    ''' Counts bytes in the default ANSI code page: on a double-byte code page, "A" plus one
    ''' ideograph gives 3 while String.Length gives 2. Empty text gives 0.
    ''' </summary>
    Public Function LenB(ByVal psText As String) As Integer
        Dim loWordByte() As Byte
        Dim loByte() As Byte
        If psText = "" Then Return 0
        loWordByte = System.Text.Encoding.Unicode.GetBytes(psText)
        loByte = System.Text.Encoding.Convert(
            System.Text.Encoding.Unicode,
            System.Text.Encoding.Default, loWordByte)
        Return loByte.Length
    End Function
    ''' <summary>
    ''' Appends psChar only when it is missing, so "C:\x" and "C:\x\" both give "C:\x\". An empty
    ''' path stays "".
    ''' </summary>
    Public Function AddBackslash(ByVal psPath As String, Optional psChar As String = "\") As String
        If psPath = "" Then
            Return ""
        Else
            If Right(psPath, 1) <> psChar Then
                Return psPath & psChar
            Else : Return psPath
            End If
        End If
    End Function

    ''' <summary>
    ''' A non-date returns Nothing, which for DateTime is DateTime.MinValue.
    ''' </summary>
    Public Function CVDate(ByVal psDate As String) As DateTime
        If Not IsDate(psDate) Then Return Nothing
        Return DateTime.Parse(psDate)
    End Function
    'calculate weekdate
    Public Function CWeekDay(ByVal psDate As String) As String
        ' FirstDayOfWeek.Monday makes Weekday return 1 for Monday through 7 for Sunday. Each
        ' number maps to its one-character Chinese day name through _T, and a non-date gives "".
        Dim lsWeek As String
        If Not IsDate(psDate) Then Return ""
        lsWeek = ""
        Select Case Weekday(CVDate(psDate), FirstDayOfWeek.Monday)
            Case 1
                lsWeek = _T("一")
            Case 2
                lsWeek = _T("二")
            Case 3
                lsWeek = _T("三")
            Case 4
                lsWeek = _T("四")
            Case 5
                lsWeek = _T("五")
            Case 6
                lsWeek = _T("六")
            Case 7
                lsWeek = _T("日")
        End Select
        Return lsWeek
    End Function

    'Wait X seconds -- not a for loop to kill time
    Public Sub Pause(ByVal seconds As Single)
        ' Blocks the calling thread; the Integer assignment rounds fractional milliseconds, so
        ' Pause(2.5) sleeps 2500 ms.
        Dim ms As Integer               ' Number of milliseconds to wait
        ms = seconds * 1000             ' Set number of milliseconds to wait
        System.Threading.Thread.Sleep(ms)    ' Sleep
    End Sub
    'QuotStr(): Add ' : Add " , 2008/08/13
    Public Function QuotStr(ByVal pvStr As String, _
                            Optional ByVal pbDoubleQuot As Boolean = False) As String
        ' Builds a quoted literal from the trimmed value with each embedded quote doubled, so
        ' O'Neil becomes 'O''Neil'. pbDoubleQuot uses and doubles " instead of '.
        If pbDoubleQuot Then
            If InStr(1, pvStr, Chr(34), vbTextCompare) > 0 Then
                QuotStr = Chr(34) & Trim(Replace(pvStr, Chr(34), Chr(34) & Chr(34))) & Chr(34) '2007/03/02 
            Else
                QuotStr = Chr(34) & Trim(pvStr) & Chr(34) '2006/03/07
            End If
        Else
            If InStr(1, pvStr, "'", vbTextCompare) > 0 Then
                QuotStr = "'" & Trim(Replace(pvStr, "'", "''")) & "'" '2007/03/02 
            Else
                QuotStr = "'" & Trim(pvStr) & "'" '2006/03/07
            End If
        End If
    End Function

    ''' <summary>
    ''' Unlike QuotStr, embedded double quotes become single quotes instead of being doubled, so a"b
    ''' gives "a'b". Empty input gives a pair of double quotes.
    ''' </summary>
    Public Function QuotDStr(ByVal pvStr As String) As String
        Dim lsValue As String
        Dim i As Integer
        If pvStr = "" Then
            QuotDStr = Chr(34) & Chr(34)
            Exit Function
        End If
        lsValue = Trim(pvStr)
        If InStr(1, pvStr, Chr(34), vbTextCompare) > 0 Then
            QuotDStr = Chr(34) & _
                       Replace(lsValue, Chr(34), "'") & _
                       Chr(34)
        Else
            QuotDStr = Chr(34) & _
                       lsValue & _
                       Chr(34)
        End If
    End Function
    'For Sybase Character
    Public Function QuotStrDQ(ByVal pvStr As String) As String
        ' Gives the same result as QuotStr(pvStr, True).
        If InStr(1, pvStr, Chr(34), vbTextCompare) > 0 Then
            QuotStrDQ = Chr(34) & Trim(Replace(pvStr, Chr(34), Chr(34) & Chr(34))) & Chr(34) '2007/03/02 
        Else
            QuotStrDQ = Chr(34) & Trim(pvStr) & Chr(34)
        End If
    End Function
    'support Oracle and SQL Server both
    'Oracle TO_DATE('' , 'yyyy/mm/dd hh24:mi:ss')
    Public Function QuotDate(ByVal pDate As Date, _
                Optional ByVal psDBType As String = "") As String
        ' Formats with gCalendar plus 24-hour time, so gCalendar must be set by InitGlobal first.
        Return QuotDate(Format(pDate, gCalendar & " HH:mm:ss"), psDBType)
    End Function

    ''' <summary>
    ''' A non-date becomes the bare keyword NULL. When gQuotDateChar is TO_DATE, the value is
    ''' reformatted inside an Oracle TO_DATE call with a matching mask. Otherwise the string goes
    ''' unchanged between two copies of gQuotDateChar. psDBType is not used.
    ''' </summary>
    Public Function QuotDate(ByVal psDate As String, _
                Optional ByVal psDBType As String = "") As String
        If Not IsDate(psDate) Then
            Return "NULL"
        End If
        Dim lsDate As String
        Select Case gQuotDateChar
            Case "TO_DATE"
                lsDate = Format(psDate, "yyyy/MM/dd HH:mm:ss")
                Return "TO_DATE('" & lsDate & "','yyyy/mm/dd hh24:mi:ss')" '20140103
            Case Else
                lsDate = psDate
                Return gQuotDateChar & lsDate & gQuotDateChar '20140103 '2008/07/30, change ( ' ) into ( # )
        End Select
    End Function


    ''' <summary>
    ''' Inserts gDateSep into a numeric string of at least 8 characters: "123456789" with "/" gives
    ''' "1234/56/78", dropping characters past the eighth. Shorter or non-numeric input comes back
    ''' unchanged.
    ''' </summary>
    Public Function DateAddSep(ByVal psDate As String) As String
        Dim lsResult As String
        If psDate = "" Then Return psDate
        If psDate.Length < 8 Then Return psDate
        If Not IsNumeric(psDate) Then Return psDate
        lsResult = Left(psDate, 4) & gDateSep
        lsResult &= Mid(psDate, 5, 2) & gDateSep
        lsResult &= Mid(psDate, 7, 2)
        Return lsResult
    End Function


    ''' <summary>
    ''' A non-date returns ""; anything else is parsed by CVDate and passed to the Date overload
    ''' with the same format.
    ''' </summary>
    Public Function DateDisp(ByVal psDate As String, _
                             Optional ByVal psDispFmt As String = "") As String
        If Not IsDate(psDate) Then Return ""
        Dim ldDate As Date
        ldDate = CVDate(psDate)
        Return DateDisp(ldDate, psDispFmt)
    End Function
End Module
