' Shared helpers for a Windows Forms program: a database-kind enum, Win32 interop structures, and
' routines that classify card numbers by length and prefix, spell integers as eight Chinese
' numerals, find, list and kill processes by image name, cut text by byte position, and clear,
' lock or unlock form controls chosen by a three-letter name prefix. CallHttp sends GET or POST
' requests. Most routines jump on error to ErrHandler, which passes the routine name to ErrorProc
' or ErrorSave and leaves through ExitProc with the function's default result. Option Compare Text
' makes every = and Select Case string test below case-insensitive. FitsCollection pairs a
' lowercased-key dictionary with an insertion-ordered list.
Option Compare Text

Imports ADODB
Imports System.Text
Imports System.Runtime.InteropServices


Partial Module bmBase

    ''' <summary>
    ''' OTHER is 0, so an unassigned DBTYPE variable reads as OTHER.
    ''' </summary>
    Public Enum DBTYPE
        MSSQL = 1
        MDB = 2
        POSTGRES = 3
        SQLITE = 4
        OTHER = 0
    End Enum


#Region "Windows API"
#Region "Type Declare"
    '***************************************************************************
    'Type Declare
    '***************************************************************************
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure DOCINFOW
        ''' <summary>
        ''' Each field is marshalled as a null-terminated UTF-16 pointer, matching the
        ''' wide-character Win32 DOCINFOW layout.
        ''' </summary>
        <MarshalAs(UnmanagedType.LPWStr)> _
        Public pDocName As String
        <MarshalAs(UnmanagedType.LPWStr)> _
        Public pOutputFile As String
        <MarshalAs(UnmanagedType.LPWStr)> _
        Public pDataType As String
    End Structure

#End Region
    Private Structure FILETIME
        Dim dwLowDateTime As Int32
        Dim dwHighDateTime As Int32
    End Structure
    Private Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Int32
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Int32
        Dim nFileSizeLow As Int32
        Dim dwReserved0 As Int32
        Dim dwReserved1 As Int32
        ''' <summary>
        ''' ByValTStr with SizeConst 260 and 14 inlines fixed-size character buffers, so the
        ''' structure's size matches the native WIN32_FIND_DATA.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)> _
        Dim cFileName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=14)> _
        Dim cAlternate As String
    End Structure
    Private Structure DCB
        Dim DCBlength As Integer
        Dim BaudRate As Integer
        ''' <summary>
        ''' The native serial DCB packs its boolean flags as bits inside this one Integer.
        ''' </summary>
        Dim fBitFields As Integer
        Dim wReserved As Short
        Dim XonLim As Short
        Dim XoffLim As Short
        Dim ByteSize As Byte
        Dim Parity As Byte
        Dim StopBits As Byte
        Dim XonChar As Byte
        Dim XoffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim EvtChar As Byte
        Dim wReserved1 As Short
    End Structure
    ''' <summary>
    ''' Field order follows the native COMMTIMEOUTS structure, values in milliseconds.
    ''' </summary>
    Private Structure COMMTIMEOUTS
        Dim ReadIntervalTimeout As Integer
        Dim ReadTotalTimeoutMultiplier As Integer
        Dim ReadTotalTimeoutConstant As Integer
        Dim WriteTotalTimeoutMultiplier As Integer
        Dim WriteTotalTimeoutConstant As Integer
    End Structure
#End Region

#Region "其他函數"
    ''' <summary>
    ''' Tests run in a fixed order and the first match jumps to SetType, so a 16-digit number
    ''' starting with 4 is VISA before the Master range is checked; input not matching any rule
    ''' returns "".
    ''' </summary>
    Public Function GetCreditCardType(ByVal psCardNo As String) As String
        On Error GoTo ErrHandler
        Const PROCNAME As String = "basBase_getCreditCardType"

        Dim tmp As String

        GetCreditCardType = ""

        tmp = ""
        If psCardNo = "" Then
            Exit Function
        End If
        ' Numbers under 13 characters cannot match any rule below.
        If Len(psCardNo) < 13 Then
            Exit Function
        End If

        If Len(psCardNo) = 13 And Left(psCardNo, 1) = "4" Then
            tmp = "VISA"
            GoTo SetType
        End If
        If Len(psCardNo) = 16 And Left(psCardNo, 1) = "4" Then
            tmp = "VISA"
            GoTo SetType
        End If
        If Len(psCardNo) = 16 Then
            ' The first two characters, taken through ValFS, must fall in 51–55; for example 5212…
            ' of length 16 gives 52 and yields "Master".
            If ValFS(Left(psCardNo, 2)) >= 51 And ValFS(Left(psCardNo, 2)) <= 55 Then
                tmp = "Master"
                GoTo SetType
            End If
        End If
        If Len(psCardNo) = 15 Then
            If Left(psCardNo, 2) = "34" Or Left(psCardNo, 2) = "37" Then
                tmp = "AE"
                GoTo SetType
            End If
        End If
        If Len(psCardNo) = 14 And Left(psCardNo, 2) = "36" Then
            tmp = "Diners"
            GoTo SetType
        End If
        ' Only 15-digit numbers starting 1800 or 2131, and 16-digit ones starting 35, are tagged
        ' JCB.
        If Len(psCardNo) = 15 And Left(psCardNo, 4) = "1800" Then
            tmp = "JCB"
            GoTo SetType
        End If
        If Len(psCardNo) = 15 And Left(psCardNo, 4) = "2131" Then
            tmp = "JCB"
            GoTo SetType
        End If
        If Len(psCardNo) = 16 And Left(psCardNo, 2) = "35" Then
            tmp = "JCB"
            GoTo SetType
        End If

        If Len(psCardNo) = 16 And Left(psCardNo, 2) = "62" Then
            tmp = "UC"
            GoTo SetType
        End If

' Reached by every matching rule and also by falling through with tmp still "".
SetType:
        GetCreditCardType = tmp

ExitProc:
        On Error Resume Next
        Exit Function

ErrHandler:
        ErrorProc(PROCNAME)
        GoTo ExitProc
        Resume Next
    End Function
    Public Function Num2Cstr8(ByVal psNum As String) As String
        If psNum = "" Then Return ""
        ' Empty or non-numeric text returns "" instead of raising.
        If IsNumeric(psNum) = False Then Return ""

        ' CInt rounds fractional text to even, so "2.5" becomes 2 before conversion.
        Return Num2Cstr8(CInt(psNum))

    End Function
#Region "數字轉換為中文圓數"
    ''' <summary>
    ''' Builds an eight-character result: padding of the zero numeral, then one numeral per digit;
    ''' for example 123 gives five zeros then the numerals for 1, 2, 3.
    ''' </summary>
    Public Function Num2Cstr8(ByVal piNum As Integer) As String

        Dim tmp1 As String
        Dim tmp2 As String
        Dim tmp As String
        Dim counter As Integer

        tmp1 = CStr(piNum)
        tmp = ""
        tmp2 = ""
        ' Padding length is 8 minus the digit count of the decimal text.
        tmp2 = New String(CChar(_T("零", "")), 8 - Len(tmp1))

        For counter = 1 To Len(tmp1)
            tmp = Mid$(tmp1, counter, 1)
            Select Case tmp
                Case "1"
                    tmp2 = (tmp2 & _T("壹", ""))
                Case "2"
                    tmp2 = (tmp2 & _T("貳", ""))
                Case "3"
                    tmp2 = (tmp2 & _T("參", ""))
                Case "4"
                    tmp2 = (tmp2 & _T("肆", ""))
                Case "5"
                    tmp2 = (tmp2 & _T("伍", ""))
                Case "6"
                    tmp2 = (tmp2 & _T("陸", ""))
                Case "7"
                    tmp2 = (tmp2 & _T("柒", ""))
                Case "8"
                    tmp2 = (tmp2 & _T("捌", ""))
                Case "9"
                    tmp2 = (tmp2 & _T("玖", ""))
                Case "0"
                    tmp2 = (tmp2 & _T("零", ""))
            End Select
        Next
        Return tmp2
    End Function
#End Region
    ''' <summary>
    ''' Runs taskkill with /F /IM on the upper-cased image name; returns True once StartProg
    ''' returns, which does not confirm the process ended.
    ''' </summary>
    Public Function KillProcessFS(ByVal psFileName As String) As Boolean
        On Error GoTo ErrHandler
        Const PROCNAME As String = "KillProcessFS"
        Dim status As Boolean
        Dim shell As String
        Dim arg As String = ""
        Dim MyExeName As String = ""
        status = False
        MyExeName = UCase(psFileName)
        ' Appends .EXE when absent, so "notepad" becomes NOTEPAD.EXE.
        If MyExeName.Contains(".EXE") = False Then MyExeName = MyExeName & ".EXE"

        shell = "taskkill"

        ' Embedded double quotes are stripped so the name stays one quoted argument.
        arg = " /F /IM """ & Replace(MyExeName, """", "") & """"
        WriteLog("Kill CMD:" & shell)
        StartProg(shell, arg, 0)
        status = True
        KillProcessFS = status

ExitProc:
        On Error Resume Next
        Exit Function

ErrHandler:
        ErrorProc(PROCNAME)
        GoTo ExitProc
        Resume Next
    End Function
#Region "IsProcessRunning 行程是否已啟動"
    ''' <summary>
    ''' 行程是否已啟動
    ''' </summary>
    ''' <param name="FileName">
    ''' </param>
    ''' <returns>
    ''' True代表已有其他行程啟動
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function IsProcessRunning(ByVal FileName As String) As Boolean
        On Error GoTo ErrHandler
        Const PROCNAME As String = "IsProcessRunning"

        Dim status As Boolean = False
        Dim AppName = FileName
        ' GetProcessesByName expects a name without extension; thanks to text comparison ".EXE" is
        ' stripped too.
        If Right(AppName, 4) = ".exe" Then AppName = Left(AppName, Len(AppName) - 4)
        If Process.GetProcessesByName(AppName).Length > 0 Then
            Return True
        End If

        ' A second lookup with ".exe" appended also counts as a match.
        If Process.GetProcessesByName(AppName & ".exe").Length > 0 Then
            Return True
        End If

        ' Reached only when neither lookup found a process; errors also end with False.
        IsProcessRunning = status

ExitProc:
        On Error Resume Next
        Exit Function

ErrHandler:
        ErrorProc(PROCNAME)
        GoTo ExitProc
        Resume Next
    End Function
#End Region

#Region "ListProcessRunning"
    Public Sub ListProcessRunning()
        On Error GoTo ErrHandler
        Const PROCNAME As String = "ListProcessRunning"
        Dim p As Process
        WriteLog("ListProcessRunning")
        For Each p In Process.GetProcesses()
            WriteLog(p.ProcessName)
            Console.WriteLine("ProcessName=>" & p.ProcessName)
        Next

ExitProc:
        On Error Resume Next
        Exit Sub

ErrHandler:
        ErrorProc(PROCNAME)
        GoTo ExitProc
        Resume Next
    End Sub
#End Region

    ''' <summary>
    ''' piStart is a 1-based byte position and piLen a byte count in the Encoding.Default byte form,
    ''' not characters; piStart+piLen-1 must not exceed that byte count.
    ''' </summary>
    Public Function CutField(ByVal psText As String, ByVal piStart As Integer, ByVal piLen As Integer) As String
        Dim ArrayText() As Byte
        Dim ArrayText2() As Byte

        If psText = "" Then
            CutField = ""
            Exit Function
        End If

        'Convert the String to a Byte Array.
        Dim temChinese As Byte() = System.Text.Encoding.Unicode.GetBytes(psText)
        'Convert the Byte type from Unicode result to ANSI result.
        ArrayText = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.Default, temChinese)
        ReDim ArrayText2(piLen - 1)
        For i = 0 To piLen - 1
            ' Under a double-byte code page "AB" followed by one CJK character is four bytes, so
            ' start 3 and length 2 returns that character.
            ArrayText2(i) = ArrayText(piStart + i - 1)
        Next
        ' Converting the slice back to UTF-16 turns the selected bytes into characters again.
        temChinese = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Unicode, ArrayText2)

        'Convert the converted Byte Array to a string.
        Return System.Text.Encoding.Unicode.GetString(temChinese)

    End Function

    ''' <summary>
    ''' Walks the control tree recursively, so text and combo boxes inside nested panels or group
    ''' boxes are cleared too.
    ''' </summary>
    Public Sub ClearForm(ByRef container As Control)
        On Error GoTo ErrHandler
        Const PROCNAME As String = "ClearForm"

        For Each Ctl As Control In container.Controls
            Select Case LeftFS(Ctl.Name, 3)
                Case "txt", "cbo"   '' 清除資料
                    Ctl.Text = ""
            End Select
            If Ctl.Controls.Count > 0 Then
                Call ClearForm(Ctl)
            End If
        Next

ExitProc:
        On Error Resume Next
        Exit Sub

ErrHandler:
        ErrorProc(PROCNAME)
        GoTo ExitProc
        Resume Next
    End Sub

    ''' <summary>
    ''' Disables check and option controls, disables and greys text and combo boxes, recursing into
    ''' child containers.
    ''' </summary>
    Public Sub LockForm(ByRef container As Control)
        On Error GoTo ErrHandler '發現錯誤時的處理
        Const PROCNAME As String = "LockForm"
        For Each Ctl As Control In container.Controls
            Select Case LeftFS(Ctl.Name, 3)
                Case "chk", "opt"   'checkbox
                    Ctl.Enabled = False
                Case "txt", "cbo"
                    Ctl.Enabled = False
                    Ctl.BackColor = Color.WhiteSmoke
            End Select
            If Ctl.Controls.Count > 0 Then
                Call LockForm(Ctl)
            End If
        Next

ExitProc:
        On Error Resume Next
        Exit Sub

ErrHandler:
        ErrorProc(PROCNAME)
        GoTo ExitProc
        Resume
    End Sub

    ''' <summary>
    ''' TabStop acts as the editable flag: tab-stop controls are enabled with a LemonChiffon
    ''' background, others stay grey.
    ''' </summary>
    Public Sub UnlockForm(ByRef container As Control)
        On Error GoTo ErrHandler '發現錯誤時的處理
        Const PROCNAME As String = "UnlockForm"
        Dim oControl As TextBox
        For Each Ctl As Control In container.Controls
            Select Case LeftFS(Ctl.Name, 3)
                Case "chk", "opt"   'checkbox
                    ' Check and option controls without TabStop are left as they are, so they stay
                    ' disabled after LockForm.
                    If Ctl.TabStop Then
                        Ctl.Enabled = True
                    End If

                Case "cbo"

                    If Ctl.TabStop = False Then
                        Ctl.Enabled = False
                        Ctl.BackColor = Color.WhiteSmoke
                    Else
                        Ctl.Enabled = True
                        Ctl.BackColor = Color.LemonChiffon
                    End If
                Case "txt"   '' text
                    ' A text box without TabStop stays enabled but read-only, so its text can
                    ' still be selected and copied.
                    If Ctl.TabStop = False Then
                        Ctl.Enabled = True
                        oControl = TryCast(Ctl, TextBox)
                        oControl.ReadOnly = True
                        Ctl.BackColor = Color.WhiteSmoke
                    Else
                        Ctl.Enabled = True
                        Ctl.BackColor = Color.LemonChiffon
                    End If

            End Select
            If Ctl.Controls.Count > 0 Then
                Call UnlockForm(Ctl)
            End If
        Next

ExitProc:
        On Error Resume Next
        Exit Sub

ErrHandler:
        ErrorProc(PROCNAME)
        GoTo ExitProc
        Resume
    End Sub

    ''' <summary>
    ''' Sends GET when POSTdata is empty, otherwise a form-urlencoded POST of its UTF-8 bytes;
    ''' returns the body only for status 200, else "".
    ''' </summary>
    Public Function CallHttp(ByVal URL As String, Optional ByVal POSTdata As String = "") As String
        On Error GoTo ErrHandler
        Const PROCNAME As String = "CallHttp"

        Dim httpReq As System.Net.HttpWebRequest
        Dim httpResp As System.Net.HttpWebResponse = Nothing

        Dim strRealHTML As String = ""
        CallHttp = ""
        httpReq = System.Net.HttpWebRequest.Create(URL)
        httpReq.Accept = "*/*"
        ' Gives up after 3000 ms; the timeout raises an error, which yields "".
        httpReq.Timeout = 3000
        ' Proxy set to Nothing sends the request directly, ignoring system proxy settings.
        httpReq.Proxy = Nothing
        If POSTdata = "" Then
            httpReq.Method = "GET"
        Else
            httpReq.Method = "POST"
        End If

        If httpReq.Method = "POST" Then
            httpReq.ContentType = "application/x-www-form-urlencoded"
            'Prepare the POST data string. You should "URL-Encoding" before, in this sample skipped for the simplicity in encoding.
            Dim EncodedString As New System.Text.UTF8Encoding()
            Dim EncodedBytes As Byte()
            EncodedBytes = EncodedString.GetBytes(POSTdata)

            httpReq.ContentLength = EncodedBytes.Length
            Dim PostDataStream As IO.Stream = httpReq.GetRequestStream()
            'This is where the POST data is sent to the server.
            PostDataStream.Write(EncodedBytes, 0, EncodedBytes.Length)
            PostDataStream.Close()
        End If
        'Here we actually pull down the source to a String Variable.
        httpResp = httpReq.GetResponse()
        ' GetResponse raises a WebException for error statuses, so those go to ErrHandler rather
        ' than here.
        If httpResp.StatusCode = Net.HttpStatusCode.OK Then
            Dim stream_reader As New System.IO.StreamReader(httpResp.GetResponseStream)
            strRealHTML = stream_reader.ReadToEnd()
        End If
        httpResp.Close()
        CallHttp = strRealHTML

ExitProc:
        On Error Resume Next
        ' Also reached from ErrHandler, so a response opened before the error is still closed.
        If httpResp IsNot Nothing Then httpResp.Close()
        Exit Function

ErrHandler:
        ErrorSave(PROCNAME, "")
        GoTo ExitProc
        Resume Next
    End Function

#End Region


End Module

''' <summary>
''' Items are reachable by case-insensitive string key or by zero-based position in insertion order.
''' </summary>
Public Class FitsCollection(Of T)
    Private _dict As New Dictionary(Of String, T)()
    Private _list As New List(Of T)()
    Public Sub Clear()
        _dict.Clear()
        _list.Clear()
    End Sub
    ''' <summary>
    ''' Get returns Nothing (the default of T) for an unknown key; Set adds through AddItem when the
    ''' key is new.
    ''' </summary>
    Default Public Property Item(psKey As String) As T
        Get
            psKey = psKey.ToLower
            If _dict.ContainsKey(psKey) Then
                Return _dict(psKey)
            Else
                Return Nothing
            End If
        End Get
        Set(value As T)
            psKey = psKey.ToLower
            If _dict.ContainsKey(psKey) Then
                _dict(psKey) = value
            Else
                AddItem(psKey, value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' An out-of-range index returns Nothing instead of raising.
    ''' </summary>
    Default Public ReadOnly Property Item(piIndex As Integer) As T
        Get
            If piIndex < 0 OrElse piIndex >= _list.Count Then
                Return Nothing
            End If

            Return _list(piIndex)
        End Get

    End Property

    ''' <summary>
    ''' A key already present is ignored, so the first item stored under it wins.
    ''' </summary>
    Public Sub AddItem(psKey As String, ByRef pItem As T)
        psKey = psKey.ToLower
        If _dict.ContainsKey(psKey) = False Then
            _dict.Add(psKey, pItem)
            _list.Add(pItem)
        End If
    End Sub
    ''' <summary>
    ''' Keys come back lowercased, not as callers originally wrote them.
    ''' </summary>
    Public ReadOnly Property Keys As Dictionary(Of String, T).KeyCollection
        Get
            Return _dict.Keys
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return _list.Count
        End Get
    End Property
    Public Function ContainsKey(psKey As String) As Boolean
        Return _dict.ContainsKey(psKey.ToLower)
    End Function
End Class
