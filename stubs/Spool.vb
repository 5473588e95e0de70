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

    ''' <summary>A new file name in the printer's folder, in the order documents were printed.</summary>
    Public Function NewDocFile(psPrinter As String, psExt As String) As String
        Dim lsDir As String = PrinterFolder(psPrinter)
        IO.Directory.CreateDirectory(lsDir)
        Dim n As Integer = Threading.Interlocked.Increment(miSeq)
        Return IO.Path.Combine(lsDir, Format(Now, "yyyyMMddHHmmssfff") & "_" & Format(n, "0000") & psExt)
    End Function
End Module
