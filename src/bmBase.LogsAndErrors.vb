Option Compare Text
Option Explicit On
Imports System.IO

Partial Module bmBase
    ''' <summary>
    ''' Path of the running log file. InitGlobal sets it, and the one-argument WriteLog appends to
    ''' it.
    ''' </summary>
    Public gLOGFile As String
    ''' <summary>
    ''' Path of the error file that ErrorProc, ErrorSave and the Exception overloads of WriteErr
    ''' append to when no other file is given.
    ''' </summary>
    Public gERRFile As String
    ''' <summary>
    ''' Display layout used by DateDisp when no format is passed, and the layout DateSave expects to
    ''' parse back.
    ''' </summary>
    Public gCalendar As String
    ''' <summary>
    ''' Separator inserted by the slashed DateDisp layouts and DateAddSep. DateSave instead reads
    ''' its fields at fixed positions, so it assumes a separator of one character.
    ''' </summary>
    Public gDateSep As String
    Public gINIFile As String
    ''' <summary>
    ''' When this is "GB", _T converts text to simplified Chinese. InitGlobal fills it from the INI
    ''' file or from the current culture.
    ''' </summary>
    Public LLID As String = ""
    Public gCustName As String
    Public gCorpName As String
    Public gLogoFile As String
    Public gAmtFmt As String = "#,##0"
    Public gUserID As String = ""
    Public vMsg As String
    Public gPOSID As String = ""
    ' Print settings of frmTM88: initForm loads them from the xxPARAM keys of the same names without
    ' the "gv"; gvNoByDate, the slips' numbering key, is the operating day (InitProgram).
    Public gvNoByDate As String = "", gvHideTimeMark As String = "", gvCustApp As String = ""
    Public gvCustCheckType As String = "", gvDeductAmtCap As String = "", gvInputCardType As String = ""
    Public gvInputServID As String = "", gvCalAmtMode As String = "", gvKPFontSize As String = ""
    Public gvKPPrintItemCode As String = "", gvKPPrintPrice As String = ""
    Public gvKPSplitS1item As String = "", gvKPSplitS2item As String = "", gvHideCheckNo As String = ""
    Public gsBatchKey As String = ""
    ' The bytes buffered for an IP printer between EP_Open and EP_Close.
    Public mbaEP_Buf As Byte()
    ''' <summary>
    ''' Control characters kept as one-character strings so they can be joined straight into command
    ''' text. DLE and EOT are declared as bytes instead.
    ''' </summary>
    Public Const ESC As String = ChrW(27), FS As String = ChrW(28), GS As String = ChrW(29)
    Public Const NUL As String = ChrW(0), vbFS As String = ChrW(28)
    Public Const CR As Char = ChrW(13), LF As Char = ChrW(10)
    Public Const DLE As Byte = 16, EOT As Byte = 4

    ''' <summary>
    ''' Builds each field as two-digit text and joins the fields in the order the layout asks for.
    ''' Because of Option Compare Text the Case labels match in any letter case, so the InitGlobal
    ''' default "yyyy/MM/dd" takes the YYYY/MM/DD branch and uses gDateSep.
    ''' </summary>
    Public Function DateDisp(ByVal pDate As Date, _
       Optional ByVal psDispFmt As String = "") As String
        Dim lsM As String, lsD As String, lsY As String
        If psDispFmt = "" Then psDispFmt = gCalendar
        lsM = Format(pDate.Month, "00")
        lsD = Format(pDate.Day, "00")
        Select Case psDispFmt
            Case "CCCMMDD"
                ' The CCC layouts count years by subtracting 1911 and pad the result to three
                ' digits. The CC layouts keep only the last two digits of the same number.
                lsY = Format(pDate.Year - 1911, "000")
                Return lsY & lsM & lsD
            Case "CCMMDD"
                lsY = Microsoft.VisualBasic.Strings.Right(Format(pDate.Year - 1911, "00"), 2)
                Return lsY & lsM & lsD
            Case "YYYY/MM"
                lsY = Format(pDate.Year, "0000")
                Return lsY & gDateSep & lsM
            Case "YYMMDD"
                lsY = Microsoft.VisualBasic.Strings.Right(Format(pDate.Year, "0000"), 2)
                Return lsY & lsM & lsD
            Case "CCC/MM/DD"
                lsY = Format(pDate.Year - 1911, "000")
                Return lsY & gDateSep & lsM & gDateSep & lsD
            Case "CC/MM/DD"
                lsY = Microsoft.VisualBasic.Strings.Right(Format(pDate.Year - 1911, "00"), 2)
                Return lsY & gDateSep & lsM & gDateSep & lsD
            Case "YYYY/MM/DD"
                lsY = Format(pDate.Year, "0000")
                Return lsY & gDateSep & lsM & gDateSep & lsD
            Case "YY/MM/DD"
                lsY = Microsoft.VisualBasic.Strings.Right(Format(pDate.Year, "0000"), 2)
                Return lsY & gDateSep & lsM & gDateSep & lsD
            ' Any other layout is passed to Format as an ordinary .NET date pattern.
            Case Else
                Return Format(pDate, psDispFmt)
        End Select
    End Function

    ''' <summary>
    ''' Reverses DateDisp for the layout in gCalendar and always returns year/month/day joined by
    ''' "/". Fields are cut at fixed character positions, so the input must match the layout
    ''' exactly.
    ''' </summary>
    Public Function DateSave(ByVal psDate As String) As String
        Dim lsM As String, lsD As String, lsY As String
        Select Case gCalendar
            Case "CCCMMDD"
                lsY = CStr(Val(Mid(psDate, 1, 3)) + 1911)
                lsM = Mid(psDate, 4, 2)
                lsD = Mid(psDate, 6, 2)
            Case "CCMMDD"
                lsY = CStr(Val(Mid(psDate, 1, 2)) + 2011)
                lsM = Mid(psDate, 3, 2)
                lsD = Mid(psDate, 5, 2)
            Case "YYYY/MM"
                lsY = Mid(psDate, 1, 4)
                lsM = Mid(psDate, 6, 2)
                ' This layout has no day field, so the first of the month is assumed.
                lsD = "01"
            Case "YYMMDD"
                lsY = "20" & Mid(psDate, 1, 2)
                lsM = Mid(psDate, 3, 2)
                lsD = Mid(psDate, 5, 2)
            Case "CCC/MM/DD"
                lsY = CStr(Val(Mid(psDate, 1, 3)) + 1911)
                lsM = Mid(psDate, 5, 2)
                lsD = Mid(psDate, 8, 2)
            Case "CC/MM/DD"
                lsY = CStr(Val(Mid(psDate, 1, 2)) + 2011)
                lsM = Mid(psDate, 4, 2)
                lsD = Mid(psDate, 7, 2)
            Case "YYYY/MM/DD"
                lsY = Mid(psDate, 1, 4)
                lsM = Mid(psDate, 6, 2)
                lsD = Mid(psDate, 9, 2)
            Case "YY/MM/DD"
                lsY = "20" & Mid(psDate, 1, 2)
                lsM = Mid(psDate, 4, 2)
                lsD = Mid(psDate, 7, 2)
            Case Else
                ' A gCalendar that matches none of these layouts gives an empty string, not an
                ' error.
                Return ""
        End Select
        Return lsY & "/" & lsM & "/" & lsD
    End Function

    Public Function HexDump( _
    ByVal psText As String, _
    Optional ByVal piLineLen As Integer = 10 _
    ) As String
        Dim lbArray() As Byte
        If psText = "" Then Return ""
        ' Dumps the UTF-16 little-endian bytes of the text, so "A" becomes "41 00 ".
        lbArray = System.Text.Encoding.Unicode.GetBytes(psText)
        Return HexDumpA(lbArray, piLineLen)
    End Function

    ''' <summary>
    ''' Gives one continuous hex string with no separators or line breaks, two digits per byte and
    ''' two bytes per character.
    ''' </summary>
    Public Function HexOut(ByVal psText As String) As String
        Dim lbArray() As Byte
        If psText = "" Then Return ""
        lbArray = System.Text.Encoding.Unicode.GetBytes(psText)
        Return HexDumpA(lbArray, -1, "")
    End Function

    Public Function HexDumpA( _
    ByVal pByteArray() As Byte, _
    Optional ByVal piLineLen As Integer = 10, _
    Optional ByVal psSep As String = " " _
    ) As String
        Dim li As Integer, ls As String
        Dim lsRet As String = ""
        If pByteArray.Length = 0 Then Return ""
        For li = 0 To pByteArray.Length - 1
            ' A break goes before every byte whose index is a nonzero multiple of piLineLen. With
            ' 10 this means bytes 0 to 9 on the first line, 10 to 19 on the next, and so on. A
            ' piLineLen of zero or less never breaks.
            If piLineLen > 0 AndAlso li > 0 AndAlso li Mod piLineLen = 0 Then lsRet &= vbCrLf
            ls = Hex(pByteArray(li))
            ' Hex drops leading zeros, so 10 becomes "A" and is padded here to "0A".
            If ls.Length = 1 Then ls = "0" & ls
            lsRet &= ls & psSep
        Next
        Return lsRet
    End Function

    Public Function Encrypt(ByVal strInput As String, Optional ByVal strKey As String = "ID_KIT") As String
        '=============================================================
        'checked: 20010611
        'Purpose: 身分證和密碼用
        'Input:   str 要編密碼的字串
        '=============================================================
        Dim x As Long, Idx As Long, y As Long
        ' XORs each character code with the key character at the same position, cycling through
        ' the key, so a six-character key repeats every six characters. Running the result through
        ' again with the same key restores the input. Mid writes into the local copy only.
        For x = 1 To Len(strInput)
            Mid(strInput, x, 1) = Chr(Asc(Mid(strInput, x, 1)) Xor Asc(Mid(strKey, ((Idx Mod Len(strKey)) + 1), 1)))
            Idx = Idx + 1
        Next
        Encrypt = strInput
    End Function

    ''' <summary>
    ''' Enter and Down send Tab and Up sends Shift+Tab, moving focus to the next or previous control
    ''' in tab order. Every other key is ignored.
    ''' </summary>
    Public Sub KeyMove(ByVal KeyCode As System.Windows.Forms.Keys)
        Select Case KeyCode
            Case Keys.Enter : SendKeys.Send("{TAB}")
            Case Keys.Down : SendKeys.Send("{TAB}")
            Case Keys.Up : SendKeys.Send("+{TAB}")
        End Select
    End Sub

    Public Sub CCenterForm(ByVal frm As System.Windows.Forms.Form)
        '====================================================================
        ' 置中
        '====================================================================
        On Error Resume Next
        If frm Is Nothing Then Exit Sub
        Dim ScW As Integer, ScH As Integer
        Dim FmH As Integer, FmW As Integer
        ScW = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
        ScH = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height
        ' Uses the primary screen's working area, which excludes the taskbar. For example, a width
        ' of 1920 and a form 800 wide put Left at 560.
        FmH = CInt(Int((ScH - frm.Size.Height) / 2))
        FmW = CInt(Int((ScW - frm.Size.Width) / 2))
        frm.Top = FmH
        frm.Left = FmW
    End Sub

    ''' <summary>
    ''' Puts the form flush against the bottom-right corner of the primary screen's working area.
    ''' Errors are ignored.
    ''' </summary>
    Public Sub RBottomForm(ByVal frm As System.Windows.Forms.Form)
        '====================================================================
        ' 置右下
        '====================================================================
        On Error Resume Next
        If frm Is Nothing Then Exit Sub
        Dim ScW As Integer, ScH As Integer
        Dim FmH As Integer, FmW As Integer
        ScW = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
        ScH = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height
        FmH = CInt(ScH - frm.Size.Height)
        FmW = CInt(ScW - frm.Size.Width)
        frm.Top = FmH
        frm.Left = FmW
    End Sub

    ''' <summary>
    ''' Reads the global Err object, so it must be called while Err still holds the error, before
    ''' any Resume. It shows a message box first and then appends a timestamped line to gERRFile.
    ''' </summary>
    Public Sub ErrorProc(ByVal psProcedureName As String)
        Dim lsError As String
        Dim lstW As IO.StreamWriter
        lsError = "Err(" & CStr(Err.Number) & ") => " & Err.Description
        MsgBox(lsError, MsgBoxStyle.Critical, psProcedureName)
        lstW = New StreamWriter(gERRFile, True, System.Text.Encoding.Default)
        lsError = Format(Now, "yyyy-MM-dd HH:mm:ss") & " [" & psProcedureName & "]: " & lsError
        lstW.WriteLine(lsError)
        lstW.Close()
    End Sub

    Public Sub ErrorSave(ByVal psProcedureName As String, _
   Optional ByVal psFile As String = "")
        Dim lsError As String, lsFile As String
        Dim lstW As IO.StreamWriter
        ' The text is built before the On Error line below, since an On Error statement clears Err
        ' and would lose the caller's error.
        lsError = Format(Now, "yyyy-MM-dd HH:mm:ss") & " [" & psProcedureName & "]: Err(" & CStr(Err.Number) & ") => " & Err.Description
        If psFile = "" Then
            lsFile = gERRFile
        Else
            lsFile = psFile
        End If
        ' From here on, failing to open or write the file is ignored, so logging an error can
        ' never raise a new one.
        On Error Resume Next
        lstW = New StreamWriter(lsFile, True, System.Text.Encoding.Default)
        lstW.WriteLine(lsError)
        lstW.Close()
    End Sub

    Public Sub WriteLog(ByVal psLogMsg As String)
        Call WriteLog(psLogMsg, gLOGFile)
    End Sub

    ''' <summary>
    ''' An empty file name or message does nothing.
    ''' </summary>
    Public Sub WriteLog(ByVal psLogMsg As String, ByVal psFileName As String)
        Dim lstW As StreamWriter
        Dim lsStr As String
        Dim liCount As Integer = 0
        If psFileName = "" Then Return
        If psLogMsg = "" Then Return
        ' Tries up to four times, pausing 0.1 s after each of the first three failures, for
        ' example while another writer holds the file. After the fourth failure it records the
        ' failure in the error file and gives up.
        Do
            Try
                liCount += 1
                lsStr = Format(Now, "yyyy-MM-dd HH:mm:ss")
                lsStr = lsStr & " => " & psLogMsg
                lstW = New StreamWriter(psFileName, True, System.Text.Encoding.Default)
                lstW.WriteLine(lsStr)
                lstW.Close()
                Exit Do
            Catch ex As Exception
                If liCount > 3 Then
                    Call ErrorSave("WriteLog:" & psFileName)
                    Exit Do
                End If
                Pause(0.1)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Appends the text plus a line break. Any failure is ignored without notice.
    ''' </summary>
    Public Sub WriteText(ByVal psText As String, ByVal psFileName As String, _
                   Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Dim lstW As StreamWriter
        If psFileName = "" Then Exit Sub
        Try
            If pEncoding Is Nothing Then pEncoding = System.Text.Encoding.Default
            lstW = New StreamWriter(psFileName, True, pEncoding)
            lstW.WriteLine(psText)
            lstW.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends without a line break, unlike WriteText, and a failure is shown in a message box.
    ''' </summary>
    Public Sub WriteStr(ByVal psText As String, ByVal psFileName As String, _
               Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Dim lstW As StreamWriter
        If psFileName = "" Then Exit Sub
        Try
            If pEncoding Is Nothing Then pEncoding = System.Text.Encoding.Default
            lstW = New StreamWriter(psFileName, True, pEncoding)
            lstW.Write(psText)
            lstW.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' These overloads pass an empty extra message, so the result is a single line of timestamp,
    ''' [tag] and the exception message.
    ''' </summary>
    Public Sub WriteErr(ByVal ex As Exception)
        Call WriteErr("", ex.Message, ex.Source, "", gERRFile)
    End Sub

    Public Sub WriteErr(ByVal ex As Exception, ByVal psTag As String)
        Call WriteErr(psTag, ex.Message, ex.Source, "", gERRFile)
    End Sub

    Public Sub WriteErr(ByVal ex As Exception, ByVal psTag As String, ByVal psFileName As String)
        Call WriteErr(psTag, ex.Message, ex.Source, "", psFileName)
    End Sub

    Private Sub WriteErr(ByVal psTag As String, _
    ByVal psErrMsg As String, _
    ByVal psSource As String, _
    ByVal psExtraMsg As String, _
    ByVal psFileName As String)
        On Error Resume Next
        Dim lsErrorMsg As String
        lsErrorMsg = Format(Now, "yyyy-MM-dd HH:mm:ss")
        lsErrorMsg = lsErrorMsg & " [" & psTag & "] " & psErrMsg
        ' Extra text goes on a second line, indented 16 spaces so it lines up under the message
        ' that follows the timestamp.
        If psExtraMsg <> "" Then
            lsErrorMsg = lsErrorMsg & vbCrLf & Space(16) & "Log => " & psExtraMsg
        End If
        Call WriteText(lsErrorMsg, psFileName)
    End Sub

    ''' <summary>
    ''' Removes at most one quote character from each end. The two ends are checked separately and
    ''' either quote kind counts, so 'abc' gives abc. Strings shorter than two characters come back
    ''' unchanged.
    ''' </summary>
    Public Function UnQuot(ByVal psString As String) As String
        On Error Resume Next
        Dim liL As Integer
        Dim liS As Integer = 1
        liL = psString.Length
        If liL < 2 Then Return psString
        If psString = "''" Then Return ""
        If psString = """""" Then Return ""
        If Left(psString, 1) = "'" Or Left(psString, 1) = """" Then
            liS = 2 : liL -= 1
        End If
        If Right(psString, 1) = "'" Or Right(psString, 1) = """" Then
            liL -= 1
        End If
        ' A two-character string made of two different quote marks leaves a length of 0 and is
        ' returned as given.
        If liL < 1 Then Return psString
        Return Mid(psString, liS, liL)
    End Function

    ''' <summary>
    ''' Accepts only text starting with "&amp;H" and returns pDefColor for anything else, including
    ''' Nothing or text of two characters or fewer.
    ''' </summary>
    Public Function TranlateColor(ByVal psColorString As String, _
                                        ByVal pDefColor As Color, Optional ByVal pbVB6 As Boolean = False) As Color
        On Error GoTo L1
        Dim lsColorString As String
        ' The return value is preset, so an error in FromHtml goes through L1, resumes at L0 and
        ' still returns pDefColor.
        TranlateColor = pDefColor
        If psColorString Is Nothing Then Return pDefColor
        If psColorString.Length <= 2 Then Return pDefColor
        If psColorString.Substring(0, 2) <> "&H" Then Return pDefColor
        lsColorString = psColorString
        If pbVB6 Then
            lsColorString = psColorString.Substring(2)
            ' Left-pads the hex digits to six, then swaps the first and last pairs to turn
            ' blue-green-red order into red-green-blue.
            lsColorString = New String("0"c, 6 - lsColorString.Length) & lsColorString
            lsColorString = "&HFF" & lsColorString.Substring(4, 2) & lsColorString.Substring(2, 2) & lsColorString.Substring(0, 2)
        End If
        Return ColorTranslator.FromHtml(lsColorString)
L0:
        On Error Resume Next
        Exit Function
L1:
        Call ErrorSave("TranlateColor")
        Resume Next
    End Function

    ''' <summary>
    ''' Converts a "&amp;H" color in blue-green-red order to an opaque color. For example,
    ''' "&amp;HFF" is padded to "0000FF" and becomes "#FFFF0000", which is red. Text starting with
    ''' "#" is read as HTML directly.
    ''' </summary>
    Public Function TransLateColor(ByVal psColorString As String, _
                                        ByVal pDefColor As Color) As Color
        Dim lsColor As String
        If psColorString.Length <= 2 Then Return pDefColor
        If Left(psColorString, 1) = "#" Then Return ColorTranslator.FromHtml(psColorString)
        If Left(psColorString, 2) <> "&H" Then Return pDefColor
        lsColor = psColorString
        lsColor = Mid(psColorString, 3)
        lsColor = New String("0"c, 6 - lsColor.Length) & lsColor
        lsColor = "#FF" & lsColor.Substring(4, 2) & _
                         lsColor.Substring(2, 2) & _
                         lsColor.Substring(0, 2)
        Return ColorTranslator.FromHtml(lsColor)
    End Function

    ''' <summary>
    ''' Drops alpha and returns blue-green-red order. For example, red has ARGB hex "FFFF0000",
    ''' which gives "&amp;H" plus "00", "00", "FF", that is "&amp;H0000FF".
    ''' </summary>
    Public Function Color2VB6Str(ByVal pColor As Color) As String
        On Error GoTo L1
        Dim lsColor As String, lsRGB As String
        Dim li As Integer
        lsColor = ""
        lsRGB = ""
        li = pColor.ToArgb
        lsRGB = li.ToString("X")
        lsColor = "&H" & Mid(lsRGB, 7) & _
                          Mid(lsRGB, 5, 2) & _
                          Mid(lsRGB, 3, 2)
        Return lsColor
L0:
        On Error Resume Next
        Exit Function
L1:
        Call ErrorProc("Color2VB6Str")
        Resume Next
    End Function

    ''' <summary>
    ''' Same conversion as TransLateColor, but white is the fallback for anything not recognized.
    ''' </summary>
    Public Function ColorFromVB6(ByVal psVB6ColorStr As String) As Color
        Dim lsColor As String
        If psVB6ColorStr.Length <= 2 Then Return Color.White
        If Left(psVB6ColorStr, 1) = "#" Then Return ColorTranslator.FromHtml(psVB6ColorStr)
        If Left(psVB6ColorStr, 2) <> "&H" Then Return Color.White
        lsColor = psVB6ColorStr
        lsColor = Mid(psVB6ColorStr, 3)
        lsColor = New String("0"c, 6 - lsColor.Length) & lsColor
        lsColor = "#FF" & lsColor.Substring(4, 2) & _
                         lsColor.Substring(2, 2) & _
                         lsColor.Substring(0, 2)
        Return ColorTranslator.FromHtml(lsColor)
    End Function

    ''' <summary>
    ''' Reads the input four hex digits at a time, turns each group into one character, and then
    ''' XORs the result with the same key as Encrypt to undo it. Characters after the last full
    ''' group of four are ignored, and input shorter than four characters gives "".
    ''' </summary>
    Public Function DecryptPWD(ByVal psPWD As String) As String
        'check: 20010611
        Dim pw, w As Object, pwd As String
        If Len(psPWD) < 4 Then Return ""
        w = Len(psPWD) Mod 4
        pwd = ""
        pw = psPWD
        Do While Len(pw) >= 4
            w = Left(pw, 4)
            pw = Mid(pw, 5)
            pwd = pwd & Chr("&H" + w)
        Loop
        Return Encrypt(pwd, "ID_KIT")
    End Function

    ''' <summary>
    ''' Applies the same XOR as Encrypt with its default key and returns the result through HexOut.
    ''' Each character therefore becomes four hex digits, low byte first.
    ''' </summary>
    Public Function IDCryptB(ByVal pInStr As String) As String
        Dim x As Long, Idx As Long, y As Long
        Dim strInput As String, strKey As String
        strInput = pInStr
        strKey = "ID_KIT"
        For x = 1 To Len(strInput)
            Mid(strInput, x, 1) = Chr(Asc(Mid(strInput, x, 1)) Xor Asc(Mid(strKey, ((Idx Mod Len(strKey)) + 1), 1)))
            Idx = Idx + 1
        Next
        Return HexOut(strInput)
    End Function

    ''' <summary>
    ''' Accepts only eight numeric characters. Each digit is multiplied by the weights
    ''' 1,2,1,2,1,2,4,1, and each product is reduced to the sum of its own digits. The number passes
    ''' when the total of these is a multiple of 10.
    ''' </summary>
    Public Function CheckBNo(ByVal psBNo As String) As Boolean
        '====================================================================
        ' 統一編號驗證
        '====================================================================
        Dim li104 As Integer, liA() As Integer
        Dim liE As Integer, liF As Integer
        CheckBNo = False
        If Len(psBNo) <> 8 Then Exit Function
        If Not IsNumeric(psBNo) Then Exit Function
        ReDim liA(7)
        For liE = 0 To 7
            liA(liE) = CInt(Val(Mid(psBNo, liE + 1, 1)))
        Next
        '======== step 1 of 2 ==========
        liA(0) *= 1 : liA(1) *= 2
        liA(2) *= 1 : liA(3) *= 2
        liA(4) *= 1 : liA(5) *= 2
        liA(6) *= 4 : liA(7) *= 1
        For liE = 0 To 7
            ' Splits each product into tens plus units. For example, a digit 9 with weight 2 gives
            ' 18, which becomes 1+8 = 9.
            liA(liE) = CInt(Int(liA(liE) / 10) + (liA(liE) Mod 10))
        Next
        '========= step 2 of 2 =============
        li104 = 0 : liF = 0
        For liE = 0 To 7
            If liE = 6 And Mid(psBNo, liE + 1, 1) = "7" Then
            Else
                li104 += liA(liE)
            End If
        Next
        If Mid(psBNo, 7, 1) = "7" Then
            If ((li104 Mod 10) <> 0) And (((li104 + 1) Mod 10) <> 0) Then Exit Function
        Else
            If (li104 Mod 10) <> 0 Then Exit Function
        End If
        Return True
    End Function

    ''' <summary>
    ''' Lets module code pump pending window messages, as ClearFile does after deleting a file.
    ''' </summary>
    Public Sub DoEvents()
        Call Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A blank name gives "". Otherwise FileInfo resolves the name against the current directory
    ''' and returns its full folder path.
    ''' </summary>
    Public Function GetPath(ByVal psFileName As String) As String
        Dim lsT As String
        Dim lFi As FileInfo
        lsT = psFileName.Trim
        If lsT = "" Then Return ""
        lFi = New FileInfo(psFileName)
        Return lFi.DirectoryName
    End Function

    ''' <summary>
    ''' Reads the whole file in the system ANSI code page. On a failure ErrorProc shows the error,
    ''' and the function keeps the empty string it was preset to.
    ''' </summary>
    Public Function GetFileText(ByVal psFileName As String) As String
        On Error GoTo L1
        GetFileText = ""
        Dim Sr As StreamReader = New StreamReader(psFileName, System.Text.Encoding.Default)
        Dim S As String
        S = Sr.ReadToEnd()
        Sr.Close()
        GetFileText = S
L0:
        On Error Resume Next
        Exit Function
L1:
        Call ErrorProc("GetFileText")
        Resume Next
    End Function

    Public Function GetFileName(ByVal psFileName As String) As String
        Dim lsT As String
        Dim lFi As FileInfo
        lsT = psFileName.Trim
        If lsT = "" Then Return ""
        lFi = New FileInfo(psFileName)
        Return lFi.Name
    End Function

    ''' <summary>
    ''' Returns the extension without its dot, so "a.txt" gives "txt" and a name without an
    ''' extension gives "".
    ''' </summary>
    Public Function GetFileExt(ByVal psFileName As String) As String
        Dim lsT As String, lsE As String
        Dim lFi As FileInfo
        lsT = psFileName.Trim
        If lsT = "" Then Return ""
        lFi = New FileInfo(psFileName)
        lsE = lFi.Extension
        If lsE = "" Then Return ""
        Return Mid(lsE, 2)
    End Function

    Public Function GetUserName() As String
        Return My.User.Name
    End Function

    Public Function GetComputerName() As String
        Return My.Computer.Name
    End Function

    ''' <summary>
    ''' Returns True if the folder already exists or could be created. DirectoryInfo.Create also
    ''' creates any missing parent folders. On failure the exception is written to gERRFile and
    ''' False is returned.
    ''' </summary>
    Public Function MakeDirPath(ByVal psDir As String) As Boolean
        Dim lDir As System.IO.DirectoryInfo
        lDir = New System.IO.DirectoryInfo(psDir)
        If lDir.Exists Then Return True
        Try
            lDir.Create()
            Return True
        Catch ex As Exception
            WriteErr(ex, "bmBase.MakeDirPath")
            Return False
        End Try
    End Function

End Module
