' Stand-in for the Windows print spooler's queue and the serial/parallel ports: one folder (the
' spool folder, environment variable LORRATIX_SPOOL, default "spool" beside the exe) in which each
' printer or port is a sub-folder and each printed document lands as a file.
Friend Module StubSpool
    Private miSeq As Integer

    Public Function SpoolFolder() As String
        Dim s As String = Environment.GetEnvironmentVariable("LORRATIX_SPOOL")
        If s = "" Then s = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "spool")
        Return s
    End Function

    ''' <summary>The folder of a printer or port; a name such as \\host\share keeps its last part.</summary>
    Public Function PrinterFolder(psName As String) As String
        Dim lsName As String = (psName & "").Trim.TrimEnd(":"c)
        If lsName.Contains("\") Then lsName = lsName.Substring(lsName.LastIndexOf("\") + 1)
        For Each c As Char In IO.Path.GetInvalidFileNameChars
            lsName = lsName.Replace(c, "_"c)
        Next
        Return IO.Path.Combine(SpoolFolder(), lsName)
    End Function

    ''' <summary>
    ''' A printed document as a new file in the printer's folder, named in the order documents were
    ''' printed. It is written beside the folder first, so the file appears whole.
    ''' </summary>
    Public Sub WriteDoc(psPrinter As String, psExt As String, pbData() As Byte)
        Dim lsDir As String = PrinterFolder(psPrinter)
        IO.Directory.CreateDirectory(lsDir)
        Dim n As Integer = Threading.Interlocked.Increment(miSeq)
        Dim lsName As String = Format(Now, "yyyyMMddHHmmssfff") & "_" & Format(n, "0000") & "_" & Process.GetCurrentProcess().Id & psExt
        Dim lsTmp As String = IO.Path.Combine(SpoolFolder(), "~" & lsName)
        IO.File.WriteAllBytes(lsTmp, pbData)
        IO.File.Move(lsTmp, IO.Path.Combine(lsDir, lsName))
    End Sub
End Module
