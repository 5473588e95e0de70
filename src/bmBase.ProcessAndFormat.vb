' Helpers for starting external programs and documents, bringing a running program's window to the
' front, and cleaning, parsing, formatting and byte-splitting strings. The process routines build
' a Process from a command string and set its working directory and window style. ShellAndWait
' also blocks until the process ends or a timeout passes. The string routines build on each other:
' FormatFS uses the module's IsDate and ValFS to choose between date, number and plain-text
' formatting. Each routine jumps to a handler that passes its name to ErrorProc or ErrorSave, then
' leaves through a label with On Error Resume Next, so a function keeps whatever result it had set
' before the error.
Option Compare Text
Imports System.IO
Imports System.Text.Encoding
Imports ADODB
Partial Module bmBase
    
    ''' <summary>
    ''' Tries an exact process-name match first, where GetProcessesByName expects the name without
    ''' ".exe". If nothing matches, it searches every process's main window title without regard to
    ''' case, and a later match overwrites an earlier one. A handle of zero means there is no main
    ''' window, so nothing is brought forward.
    ''' </summary>
    Public Sub ShowProgToFront(psProgName As String)
        On Error GoTo L1
        Dim lhWnd As Int32 = 0
        Dim lProcess As System.Diagnostics.Process
        Dim lProcesses() As System.Diagnostics.Process
        Dim sProgName As String = psProgName

        lProcesses = System.Diagnostics.Process.GetProcessesByName(sProgName)
        If lProcesses.Length > 0 Then
            lhWnd = CInt(lProcesses(0).MainWindowHandle)
        Else
            For Each lProcess In System.Diagnostics.Process.GetProcesses
                If InStr(lProcess.MainWindowTitle, sProgName, CompareMethod.Text) > 0 Then
                    lhWnd = CInt(lProcess.MainWindowHandle)
                End If
            Next
        End If

        If lhWnd > 0 Then
            Call SetForegroundWindow(lhWnd)
        End If

        L0:
        On Error Resume Next
        Exit Sub
        L1:
        Call ErrorProc("ShowProgToFront")
        GoTo L0
        Resume Next
    End Sub
    ''' <summary>
    ''' Returns False until Start succeeds, then True, so a failed start reported through ErrorSave
    ''' yields False. Unlike StartDoc, psArg is passed whole without splitting. vbHide gives a
    ''' hidden window with no console. Style 2 gives maximized, and any other value gives normal.
    ''' </summary>
    Public Function StartProg(psProg As String, Optional psArg As String = "", Optional piWindowStyle As Integer = vbHide) As Object
        On Error GoTo L1
        Dim lReply As String = ""
        Dim lProcess As System.Diagnostics.Process
        Dim sPath As String = ""

        StartProg = False
        lProcess = New System.Diagnostics.Process()
        lProcess.StartInfo.FileName = psProg
        If InStr(psProg, "\") > 0 Then
            lProcess.StartInfo.WorkingDirectory = GetPath(psProg)
        Else
            lProcess.StartInfo.WorkingDirectory = App.Path
        End If
        If psArg <> "" Then
            lProcess.StartInfo.Arguments = psArg
        End If
        If piWindowStyle = vbHide Then
            lProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            lProcess.StartInfo.CreateNoWindow = True
        Else
            If piWindowStyle = 2 Then
                lProcess.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
            Else
                lProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            End If
        End If

        lProcess.Start()
        StartProg = True

        L0:
        On Error Resume Next
        Exit Function
        L1:
        Call ErrorSave("StartProg:" & psProg, "")
        GoTo L0
        Resume Next
    End Function
#Region "Rutiner för strängar/databaser mm"
    ''' <summary>
    ''' Starts a file or command without waiting for it. The program is the text before the first
    ''' space, and the rest is passed as arguments with its leading space kept; "x.exe a b" runs
    ''' "x.exe" with " a b". The working directory is set only when the program part contains a
    ''' backslash.
    ''' </summary>
    Public Sub StartDoc(psCmd As String, Optional piWindowStyle As Integer = 1)
        On Error GoTo L1
        Dim liPos As Integer = 0
        Dim lProcess As System.Diagnostics.Process
        Dim sFile As String = ""
        Dim sArg As String = ""

        liPos = InStr(psCmd, " ")
        If liPos <= 0 Then
            sFile = psCmd
        Else
            sFile = Mid(psCmd, 1, liPos - 1)
            sArg = Mid(psCmd, liPos)
        End If

        lProcess = New System.Diagnostics.Process()
        lProcess.StartInfo.FileName = sFile
        If InStr(sFile, "\") > 0 Then lProcess.StartInfo.WorkingDirectory = GetPath(sFile)
        lProcess.StartInfo.Arguments = sArg
        ' Style 1 is normal and 2 is maximized. Any other value is minimized and also sets
        ' CreateNoWindow.
        If piWindowStyle = 1 Then
            lProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        Else
            If piWindowStyle = 2 Then
                lProcess.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
            Else
                lProcess.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
                lProcess.StartInfo.CreateNoWindow = True
            End If
        End If

        lProcess.Start()

        L0:
        On Error Resume Next
        Exit Sub
        L1:
        Call ErrorProc("StartDoc")
        GoTo L0
        Resume Next
    End Sub
    ''' <summary>
    ''' Uses the same first-space split as StartDoc, and falls back to App.Path when the program has
    ''' no folder part. Returns True only when the process has ended by itself.
    ''' </summary>
    Public Function ShellAndWait(psCmd As String, Optional piWindowStyle As Integer = 1, Optional piWaitSec As Integer = 0) As Boolean
        On Error GoTo L1
        Dim liPos As Integer = 0
        Dim lProcess As System.Diagnostics.Process
        Dim sFile As String = ""
        Dim sArg As String = ""

        ShellAndWait = False
        sFile = ""
        sArg = ""
        liPos = 0

        liPos = InStr(psCmd, " ")
        If liPos <= 0 Then
            sFile = psCmd
        Else
            sFile = Mid(psCmd, 1, liPos - 1)
            sArg = Mid(psCmd, liPos)
        End If

        lProcess = New System.Diagnostics.Process()
        lProcess.StartInfo.FileName = sFile
        If InStr(sFile, "\") > 0 Then
            lProcess.StartInfo.WorkingDirectory = GetPath(sFile)
        Else
            lProcess.StartInfo.WorkingDirectory = App.Path
        End If
        lProcess.StartInfo.Arguments = sArg
        If piWindowStyle = 1 Then
            lProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        Else
            lProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        End If

        lProcess.Start()

        ' With piWaitSec 10 it waits up to 10000 ms, and if the process is still running it kills
        ' it and leaves with False. With 0 or less it waits with no limit.
        If piWaitSec > 0 Then
            lProcess.WaitForExit(piWaitSec * 1000)
            If lProcess.HasExited = False Then
                lProcess.Kill()
                lProcess.Close()
                GoTo L0
            End If
        Else
            lProcess.WaitForExit()
        End If
        lProcess.Close()
        ShellAndWait = True

        L0:
        On Error Resume Next
        Exit Function
        L1:
        Call ErrorSave("ShellAndWait", "")
        GoTo L0
        Resume Next
    End Function
#End Region
#Region "Rutiner för strängar/databaser mm"
    ''' <summary>
    ''' Trims spaces first and then removes every CR and LF, including those inside the text. For "a
    ''' \r\n", Trim sees a trailing LF and removes nothing, so the result is "a " with its space
    ''' kept.
    ''' </summary>
    Public Function TrimFS(pString As String) As String
        On Error GoTo L1
        Dim lResult As String = ""
        lResult = Trim(pString)
        TrimFS = lResult.Replace(vbCr, "").Replace(vbLf, "")

        L0:
        On Error Resume Next
        Exit Function
        L1:
        Call ErrorSave("TrimFS", "")
        GoTo L0
        Resume Next
    End Function
    ''' <summary>
    ''' Val reads leading digits with a period as the decimal point and stops at the first character
    ''' it cannot use. "12%" gives 12, "=5" gives 5, and "1,234.5" passes IsNumeric and gives 1234.5
    ''' once the comma is removed. Empty or non-numeric text gives 0.
    ''' </summary>
    Public Function ValFS(psValue As String) As Decimal
        On Error GoTo L2
        ValFS = 0
        If psValue = "" Then 
        ElseIf InStr(psValue, "%") > 0 Then
            ValFS = Val(Replace(psValue, "%", ""))
        ElseIf InStr(psValue, "=") > 0 Then
            ValFS = Val(Replace(psValue, "=", ""))
        ElseIf IsNumeric(psValue) Then 
            If InStr(psValue, ",") > 0 Then
                ValFS = Val(Replace(psValue, ",", ""))
            Else
                ValFS = Val(psValue)
            End If
        End If

        L1:
        On Error Resume Next
        Exit Function
        L2:
        Call ErrorProc("ValFS")
        GoTo L1
        Resume Next
    End Function
    ''' <summary>
    ''' Shadows Information.IsDate inside this module. Text under 8 characters, such as "1/2/24",
    ''' and any text containing a comma is rejected before the library check runs.
    ''' </summary>
    Public Function IsDate(psDate As String) As Boolean
        psDate = Trim(psDate)
        If psDate = "" Then
            IsDate = False
        ElseIf psDate.Length < 8 Then
            IsDate = False
        ElseIf InStr(psDate, ",") > 0 Then 
            IsDate = False
        Else
            IsDate = Information.IsDate(psDate)
        End If
    End Function
    ''' <summary>
    ''' Replace compares case-sensitively by default, so only the exact tokens change. "YYYY-MM-DD
    ''' hh:mm" becomes "yyyy-MM-dd HH:mm", which gives a 24-hour clock. Numeric text has its commas
    ''' removed and goes through ValFS, so "1,234" is formatted as 1234. Other text is returned
    ''' trimmed but otherwise unchanged.
    ''' </summary>
    Public Function FormatFS(psText As String, psFormat As String) As String
        On Error GoTo L2
        psText = Trim(psText)
        If psText = "" Then
            FormatFS = ""
        ElseIf IsDate(psText) Then
            psFormat = Replace(psFormat, "YY", "yy")
            psFormat = Replace(psFormat, "DD", "dd")
            psFormat = Replace(psFormat, "hh", "HH")
            psFormat = Replace(psFormat, "SS", "ss")
            FormatFS = Format(CVDate(psText), psFormat)
        ElseIf IsNumeric(psText) Then
            psText = Replace(psText, ",", "")
            FormatFS = Format(ValFS(psText), psFormat)
        Else
            FormatFS = psText
        End If
        L1:
        On Error Resume Next
        Exit Function
        L2:
        Call ErrorProc("FormatFS")
        GoTo L1
        Resume Next
    End Function
    Public Function FormatFS(piNum As Integer, psFormat As String) As String
        On Error GoTo L1

        FormatFS = Format(piNum, psFormat)

        L0:
        On Error Resume Next
        Exit Function
        L1:
        Call ErrorProc("FormatFS")
        GoTo L0
        Resume Next
    End Function
    Public Function FormatFS(piNum As Decimal, psFormat As String) As String
        On Error GoTo L1

        FormatFS = Format(piNum, psFormat)

        L0:
        On Error Resume Next
        Exit Function
        L1:
        Call ErrorProc("FormatFS")
        GoTo L0
        Resume Next
    End Function
    Public Sub SplitFS(psTest As String, piLen As Integer, ByRef psLine1 As String, ByRef psLine2 As String)
        On Error GoTo L1

        Dim lTestByte() As Byte
        Dim lLine1Byte() As Byte
        Dim lLine2Byte() As Byte
        Dim lUnicodeByte() As Byte
        Dim liLength As Integer
        Dim liSplit As Integer
        Dim i As Integer
        Dim j As Integer
        Dim s2 As String

        If psTest = "" Then
            psLine1 = ""
            psLine2 = ""
        Else
            lUnicodeByte = System.Text.Encoding.Unicode.GetBytes(psTest)
            lTestByte = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.Default, lUnicodeByte)
            liLength = lTestByte.Length
            If liLength <= piLen Then
                psLine1 = psTest
                psLine2 = ""
            Else
                liSplit = 0
                ' Adds whole characters until the next one would exceed piLen, so a multi-byte
                ' character is never cut. With piLen 5 and "abcdefg" in single-byte text, liSplit
                ' becomes 5, giving "abcde" and "fg".
                For i = 0 To psTest.Length - 1
                    j = System.Text.Encoding.Default.GetByteCount(psTest.Substring(i, 1))
                    If liSplit + j > piLen Then Exit For
                    liSplit = liSplit + j
                Next
                s2 = liLength - liSplit
                ReDim lLine1Byte(liSplit - 1)
                ReDim lLine2Byte(s2 - 1)
                For i = 0 To liSplit - 1
                    lLine1Byte(i) = lTestByte(i)
                Next
                For j = liSplit To liLength - 1
                    lLine2Byte(j - liSplit) = lTestByte(j)
                Next

                lUnicodeByte = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Unicode, lLine1Byte)
                psLine1 = System.Text.Encoding.Unicode.GetString(lUnicodeByte)
                If piLen > liSplit Then psLine1 = psLine1 & " "
                lUnicodeByte = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Unicode, lLine2Byte)
                psLine2 = System.Text.Encoding.Unicode.GetString(lUnicodeByte)
            End If
        End If
        L0:
        On Error Resume Next
        Exit Sub
        L1:
        Call ErrorProc("SplitFS")
        GoTo L0
        Resume Next
    End Sub
#End Region
End Module
