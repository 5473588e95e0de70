' Stand-in for the Windows DLL functions the program calls without declaring them: kernel32's INI
' profile functions (over real INI files, UTF-8), winspool's raw printing and kernel32's COM/LPT
' port files (over the spool folder of Spool.vb: a printer or port exists when its folder does, and
' each finished document lands there as one file). WinInet FTP and user32's SetForegroundWindow,
' which nothing reaches here, are the real Windows declarations.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Partial Module bmBase
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = 3
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const NOPARITY As Integer = 0
    Private Const ODDPARITY As Integer = 1
    Private Const EVENPARITY As Integer = 2
    Private Const ONESTOPBIT As Integer = 0
    Private Const INTERNET_DEFAULT_FTP_PORT As Short = 21
    Private Const INTERNET_SERVICE_FTP As Integer = 1
    Private Const INTERNET_FLAG_PASSIVE As Integer = &H8000000

#Region "INI files"
    Private ReadOnly moIniLock As New Object

    Private Function IniLines(psFile As String) As List(Of String)
        Dim loLines As New List(Of String)
        If File.Exists(psFile) Then loLines.AddRange(File.ReadAllLines(psFile, Encoding.UTF8))
        Return loLines
    End Function

    Private Function IniPath(psFile As String) As String
        If Path.DirectorySeparatorChar <> "\"c Then Return psFile.Replace("\"c, Path.DirectorySeparatorChar)
        Return psFile
    End Function

    ''' <summary>The section name of a "[name]" line, or Nothing for any other line.</summary>
    Private Function IniSection(psLine As String) As String
        Dim s As String = psLine.Trim
        If s.StartsWith("[") AndAlso s.Contains("]") Then Return s.Substring(1, s.IndexOf("]") - 1).Trim
        Return Nothing
    End Function

    Private Function IniIsKey(psLine As String, psKey As String) As Boolean
        Dim i As Integer = psLine.IndexOf("="c)
        Return i >= 0 AndAlso String.Equals(psLine.Substring(0, i).Trim, psKey, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function GetPrivateProfileString(psSection As String, psKey As String, psDefault As String,
                                             psReturned As StringBuilder, piSize As Integer, psFile As String) As Integer
        ' A Nothing section or key matches no line here, so the default comes back. Windows
        ' instead returns the names of all sections, or of all keys in the section, separated by
        ' nulls.
        Dim lsValue As String = psDefault & ""
        Dim lbIn As Boolean = False
        Try
            SyncLock moIniLock
                For Each lsLine As String In IniLines(IniPath(psFile))
                    Dim lsSect As String = IniSection(lsLine)
                    If lsSect IsNot Nothing Then
                        lbIn = String.Equals(lsSect, psSection, StringComparison.OrdinalIgnoreCase)
                    ElseIf lbIn AndAlso IniIsKey(lsLine, psKey) Then
                        lsValue = lsLine.Substring(lsLine.IndexOf("="c) + 1).Trim
                        If lsValue.Length > 1 AndAlso (lsValue(0) = """"c OrElse lsValue(0) = "'"c) AndAlso lsValue.EndsWith(lsValue(0)) Then
                            lsValue = lsValue.Substring(1, lsValue.Length - 2)
                        End If
                        Exit For
                    End If
                Next
            End SyncLock
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
        If lsValue.Length > piSize - 1 Then lsValue = lsValue.Substring(0, Math.Max(piSize - 1, 0))
        psReturned.Length = 0
        psReturned.Append(lsValue)
        Return lsValue.Length
    End Function

    ''' <summary>Sets key=value in the section, adding the file, section or key as needed; a Nothing value removes the key.</summary>
    Private Function WritePrivateProfileString(psSection As String, psKey As String, psValue As String, psFile As String) As Boolean
        ' A Nothing key does not delete the whole section here, as it does in Windows. It matches
        ' no line, so with a value given, a line "=value" is added.
        Try
            SyncLock moIniLock
                Dim lsFile As String = IniPath(psFile)
                Dim loLines As List(Of String) = IniLines(lsFile)
                Dim liSect As Integer = -1, liEnd As Integer = loLines.Count
                For i As Integer = 0 To loLines.Count - 1
                    Dim lsSect As String = IniSection(loLines(i))
                    If lsSect Is Nothing Then Continue For
                    If liSect >= 0 Then liEnd = i : Exit For
                    If String.Equals(lsSect, psSection, StringComparison.OrdinalIgnoreCase) Then liSect = i
                Next
                If liSect < 0 Then
                    If psValue Is Nothing Then Return True
                    loLines.Add("[" & psSection & "]")
                    liSect = loLines.Count - 1
                    liEnd = loLines.Count
                End If
                Dim liKey As Integer = loLines.FindIndex(liSect + 1, liEnd - liSect - 1, Function(s) IniIsKey(s, psKey))
                If liKey >= 0 AndAlso psValue Is Nothing Then
                    loLines.RemoveAt(liKey)
                ElseIf liKey >= 0 Then
                    loLines(liKey) = loLines(liKey).Substring(0, loLines(liKey).IndexOf("="c)).Trim & "=" & psValue
                ElseIf psValue IsNot Nothing Then
                    Do While liEnd > liSect + 1 AndAlso loLines(liEnd - 1).Trim = ""
                        liEnd -= 1
                    Loop
                    loLines.Insert(liEnd, psKey & "=" & psValue)
                End If
                File.WriteAllLines(lsFile, loLines, New UTF8Encoding(False))
            End SyncLock
            Return True
        Catch ex As IOException
            Return False
        Catch ex As UnauthorizedAccessException
            Return False
        End Try
    End Function
#End Region

#Region "Printers and ports: handles over the spool folder"
    Private ReadOnly moDevName As New Dictionary(Of Integer, String)
    Private ReadOnly moDevDoc As New Dictionary(Of Integer, MemoryStream)
    Private miDevSeq As Integer

    ''' <summary>A new handle for the printer or port, or IntPtr(-1) when its folder does not exist.</summary>
    Private Function DevOpen(psName As String) As IntPtr
        If Not Directory.Exists(StubSpool.PrinterFolder(psName)) Then Return New IntPtr(INVALID_HANDLE_VALUE)
        SyncLock moDevName
            miDevSeq += 1
            moDevName(miDevSeq) = psName
            Return New IntPtr(miDevSeq)
        End SyncLock
    End Function

    ''' <summary>The open document of a handle, or Nothing.</summary>
    Private Function DevDoc(h As IntPtr) As MemoryStream
        SyncLock moDevName
            Dim loDoc As MemoryStream = Nothing
            moDevDoc.TryGetValue(h.ToInt32, loDoc)
            Return loDoc
        End SyncLock
    End Function

    ''' <summary>Writes the handle's document as one file into its folder and ends it.</summary>
    Private Function DevEndDoc(h As IntPtr, pbSkipEmpty As Boolean) As Boolean
        Dim loDoc As MemoryStream = Nothing, lsName As String
        SyncLock moDevName
            If Not moDevDoc.TryGetValue(h.ToInt32, loDoc) Then Return False
            moDevDoc.Remove(h.ToInt32)
            lsName = moDevName(h.ToInt32)
        End SyncLock
        If loDoc.Length > 0 OrElse Not pbSkipEmpty Then
            StubSpool.WriteDoc(lsName, ".prn", loDoc.ToArray)
        End If
        Return True
    End Function

    Private Function DevClose(h As IntPtr) As Boolean
        SyncLock moDevName
            moDevDoc.Remove(h.ToInt32)
            Return moDevName.Remove(h.ToInt32)
        End SyncLock
    End Function

    Private Function OpenPrinter(psPrinterName As String, ByRef phPrinter As IntPtr, pDefault As IntPtr) As Boolean
        Dim h As IntPtr = DevOpen(psPrinterName)
        If h.ToInt32 = INVALID_HANDLE_VALUE Then Return False
        phPrinter = h
        Return True
    End Function

    ''' <summary>Starts a document on the printer; returns its job number, 0 when the handle is not open.</summary>
    Private Function StartDocPrinter(hPrinter As IntPtr, piLevel As Integer, ByRef pDocInfo As DOCINFOW) As Integer
        ' The level and pDocInfo are ignored, so a document name, output file or data type set
        ' there changes nothing. The job number returned is the handle's own number.
        SyncLock moDevName
            If Not moDevName.ContainsKey(hPrinter.ToInt32) Then Return 0
            moDevDoc(hPrinter.ToInt32) = New MemoryStream
        End SyncLock
        Return hPrinter.ToInt32
    End Function

    Private Function StartPagePrinter(hPrinter As IntPtr) As Boolean
        Return DevDoc(hPrinter) IsNot Nothing
    End Function

    Private Function EndPagePrinter(hPrinter As IntPtr) As Boolean
        Return DevDoc(hPrinter) IsNot Nothing
    End Function

    Private Function WritePrinter(hPrinter As IntPtr, pBuf As IntPtr, piCount As Integer, ByRef piWritten As Integer) As Boolean
        piWritten = 0
        Dim loDoc As MemoryStream = DevDoc(hPrinter)
        If loDoc Is Nothing Then Return False
        Dim lb(piCount - 1) As Byte
        Marshal.Copy(pBuf, lb, 0, piCount)
        loDoc.Write(lb, 0, piCount)
        piWritten = piCount
        Return True
    End Function

    Private Function EndDocPrinter(hPrinter As IntPtr) As Boolean
        Return DevEndDoc(hPrinter, False)
    End Function

    Private Function ClosePrinter(hPrinter As IntPtr) As Boolean
        Return DevClose(hPrinter)
    End Function

    ''' <summary>Opens a COM/LPT port: its handle collects what is written until CloseHandle.</summary>
    Private Function CreateFile(psName As String, piAccess As Integer, piShare As Integer, pSecurity As IntPtr,
                                piDisposition As Integer, piFlags As Integer, hTemplate As IntPtr) As IntPtr
        ' Access, share mode, disposition and flags are ignored. Any name with a spool folder
        ' opens, as often as asked, and each handle starts with an empty buffer.
        Dim h As IntPtr = DevOpen(psName)
        If h.ToInt32 <> INVALID_HANDLE_VALUE Then
            SyncLock moDevName
                moDevDoc(h.ToInt32) = New MemoryStream
            End SyncLock
        End If
        Return h
    End Function

    Private Function GetCommState(h As IntPtr, ByRef pDcb As DCB) As Boolean
        ' Only DCBlength is set and the other fields keep what the caller passed. Windows fills
        ' them with the port's current baud rate, parity and other settings.
        pDcb.DCBlength = Marshal.SizeOf(GetType(DCB))
        Return DevDoc(h) IsNot Nothing
    End Function

    Private Function SetCommState(h As IntPtr, ByRef pDcb As DCB) As Boolean
        ' The settings are neither checked nor kept, so a later GetCommState does not return them.
        Return DevDoc(h) IsNot Nothing
    End Function

    Private Function GetCommTimeouts(h As IntPtr, ByRef pTimeouts As COMMTIMEOUTS) As Boolean
        ' pTimeouts is left as passed, where Windows fills it with the port's current timeouts.
        Return DevDoc(h) IsNot Nothing
    End Function

    Private Function SetCommTimeouts(h As IntPtr, ByRef pTimeouts As COMMTIMEOUTS) As Boolean
        Return DevDoc(h) IsNot Nothing
    End Function

    Private Function WriteFile(h As IntPtr, pBuf() As Byte, piCount As Integer, ByRef piWritten As Integer, pOverlapped As IntPtr) As Boolean
        piWritten = 0
        Dim loDoc As MemoryStream = DevDoc(h)
        If loDoc Is Nothing Then Return False
        loDoc.Write(pBuf, 0, piCount)
        piWritten = piCount
        Return True
    End Function

    ''' <summary>Nothing answers on a port here: a read ends at its timeout with 0 bytes.</summary>
    Private Function ReadFile(h As IntPtr, pBuf() As Byte, piCount As Integer, ByRef piRead As Integer, pOverlapped As IntPtr) As Boolean
        piRead = 0
        Return DevDoc(h) IsNot Nothing
    End Function

    ''' <summary>Closes a port; what was written to it lands as one file in the port's folder.</summary>
    Private Function CloseHandle(h As IntPtr) As Boolean
        If DevDoc(h) IsNot Nothing Then DevEndDoc(h, True)
        Return DevClose(h)
    End Function
#End Region

#Region "WinInet FTP and user32 (real Windows calls)"
    Private Declare Auto Function InternetOpen Lib "wininet.dll" (ByVal lpszAgent As String, ByVal dwAccessType As Integer,
        ByVal lpszProxy As String, ByVal lpszProxyBypass As String, ByVal dwFlags As Integer) As IntPtr
    Private Declare Auto Function InternetConnect Lib "wininet.dll" (ByVal hInternet As IntPtr, ByVal lpszServerName As String,
        ByVal nServerPort As Short, ByVal lpszUserName As String, ByVal lpszPassword As String, ByVal dwService As Integer,
        ByVal dwFlags As Integer, ByVal dwContext As IntPtr) As IntPtr
    Private Declare Auto Function FtpSetCurrentDirectory Lib "wininet.dll" (ByVal hConnect As IntPtr, ByVal lpszDirectory As String) As Boolean
    Private Declare Auto Function FtpGetFile Lib "wininet.dll" (ByVal hConnect As IntPtr, ByVal lpszRemoteFile As String,
        ByVal lpszNewFile As String, ByVal fFailIfExists As Boolean, ByVal dwFlagsAndAttributes As Integer,
        ByVal dwFlags As Integer, ByVal dwContext As IntPtr) As Boolean
    Private Declare Auto Function FtpPutFile Lib "wininet.dll" (ByVal hConnect As IntPtr, ByVal lpszLocalFile As String,
        ByVal lpszNewRemoteFile As String, ByVal dwFlags As Integer, ByVal dwContext As IntPtr) As Boolean
    Private Declare Auto Function InternetGetLastResponseInfo Lib "wininet.dll" (ByRef lpdwError As Integer,
        ByVal lpszBuffer As String, ByRef lpdwBufferLength As Integer) As Boolean
    Private Declare Function InternetCloseHandle Lib "wininet.dll" (ByVal hInternet As IntPtr) As Boolean
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As IntPtr) As Boolean
#End Region
End Module
