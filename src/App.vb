' Shared read-only properties report the running program's folder, assembly name, version and
' title, the last write time of its executable, and whether another process has the same name.
Option Compare Text

Imports System.Windows.Forms

Friend Class App
    Public Shared ReadOnly Property Path() As String
        Get
            Return Application.StartupPath
        End Get
    End Property

    Public Shared ReadOnly Property EXEName() As String
        Get
            Dim s As String = My.Application.Info.AssemblyName
            Return s
        End Get
    End Property
    Public Shared ReadOnly Property Version() As String
        Get
            Dim s As String = My.Application.Info.Version.ToString
            Return s
        End Get
    End Property
    Public Shared ReadOnly Property Title() As String
        Get
            Dim s As String = My.Application.Info.Title
            Return s
        End Get
    End Property

    Public Shared ReadOnly Property UpdateDate() As String
        Get
            ''Update EXE date
            Dim fileName As String
            Dim fileInf As IO.FileInfo

            ' The path assumes the executable file is named after the assembly with an ".exe"
            ' extension.
            fileName = Path & "\" & EXEName & ".exe"

            fileInf = New IO.FileInfo(fileName)

            ' The 24-hour format means a write at 2:05 PM appears as 14:05:00.
            Return Format(fileInf.LastWriteTime, "yyyy-MM-dd HH:mm:ss")
        End Get
    End Property
    Public Shared ReadOnly Property PrevInstance() As Boolean
        Get
            Dim mutexName = EXEName
            ' The current process is in this list, so a count above one means another process has
            ' the same name.
            Dim procList As Process() = Process.GetProcessesByName(mutexName)
            If procList.Length > 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
End Class
