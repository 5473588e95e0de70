' Stand-in for ComponentOne VSPrinter 8 (ActiveX printer control AxVSPrinter8Lib.AxVSPrinter and
' the VSPrinter8Lib enums). It acts as a printer driver: from StartDoc to EndDoc it collects the
' document as plain text, and EndDoc writes it as one UTF-8 file (no BOM, each line ending in LF)
' named by StubSpool.WriteDoc(Device, ".txt", …) into the folder of the printer named by Device.
' Text rules, one document line each:
'   Paragraph = s     s ends the current line (text left by CtlText comes first on the same line).
'   CtlText = s       s continues the current line; every vbCrLf (or lone CR / LF) in s ends a line.
'   FontName "control" with CtlText "C" (paper cut) writes "[CUT]"; any other CtlText or Paragraph
'                     in that font is a printer command and writes nothing.
'   Picture = img     inside a document writes "[PICTURE]".
'   NewPage()         writes "[PAGE]".
'   DrawLine(...)     writes 32 "-".
'   AddTable(format, header, body[, headerShade, bodyShade, append]) writes the header (when not ""
'                     and not append, since an appended table continues the one above) and then
'                     each body row as one line, its cells joined by " | ". TableSep gives the
'                     cell separator (1st char) and row separator (2nd char), default "|;". A row
'                     separator at the very end makes no empty row, and "" makes no row. The
'                     format (column widths and alignment) and the shades are not used.
' [CUT], [PICTURE], [PAGE], tables and rules first end any unfinished CtlText line.
' PrintDoc writes the last finished document again (a second copy) to the current Device.
' Output outside StartDoc/EndDoc is dropped. Fonts, margins, positions, alignment, borders,
' Preview and AbortWindow are only stored. Devices/NDevices list the printer sub-folders of
' StubSpool.SpoolFolder().
Imports LorraTix ' StubSpool (Spool.vb) lives in the project's root namespace

Namespace Global.AxVSPrinter8Lib
    Public Class AxVSPrinter
        Inherits System.Windows.Forms.Control
        Implements System.ComponentModel.ISupportInitialize

        Private mDoc As List(Of String)   ' lines of the open document, Nothing when none is open
        Private mLine As String = ""      ' unfinished line written by CtlText
        Private mLastDoc As String        ' text of the last finished document, for PrintDoc
        Private mCtlText As String = ""
        Private mParagraph As String = ""
        Private mPicture As Image

        Public Property OcxState As System.Windows.Forms.AxHost.State
        Public Property Device As String = ""
        Public Property Preview As Boolean
        Public Property DocName As String = ""
        Public Property CurrentX As Double
        Public Property CurrentY As Double
        Public Property MarginLeft As Double
        Public Property MarginRight As Double
        Public Property MarginTop As Double
        Public Property MarginBottom As Double
        Public Property X1 As Double
        Public Property Y1 As Double
        Public Property X2 As Double
        Public Property Y2 As Double
        Public Property PhysicalPage As Boolean
        Public Property AbortWindow As Boolean
        Public Property FontName As String = ""
        Public Property FontBold As Boolean
        Public Property FontSize As Single
        Public Property LineSpacing As Single
        Public Property SpaceBefore As Double
        Public Property TextColor As Color
        Public Property Orientation As Global.VSPrinter8Lib.OrientationSettings
        Public Property TableBorder As Global.VSPrinter8Lib.TableBorderSettings
        Public Property TextAlign As Global.VSPrinter8Lib.TextAlignSettings
        Public Property TableSep As String = "|;"

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public ReadOnly Property NDevices As Integer
            Get
                Return DeviceList.Length
            End Get
        End Property

        Public ReadOnly Property Devices(i As Integer) As String
            Get
                Return DeviceList(i)
            End Get
        End Property

        Private Function DeviceList() As String()
            If Not IO.Directory.Exists(StubSpool.SpoolFolder()) Then Return New String() {}
            Dim la = IO.Directory.GetDirectories(StubSpool.SpoolFolder()).Select(Function(d) IO.Path.GetFileName(d)).ToArray
            Array.Sort(la, StringComparer.Ordinal)
            Return la
        End Function

        Public Sub StartDoc()
            mDoc = New List(Of String)
            mLine = ""
        End Sub

        Public Sub EndDoc()
            If mDoc Is Nothing Then Exit Sub
            If mLine <> "" Then EndLine()
            mLastDoc = String.Concat(mDoc.Select(Function(s) s & vbLf))
            mDoc = Nothing
            PrintDoc()
        End Sub

        Public Sub KillDoc()
            mDoc = Nothing
        End Sub

        ''' <summary>Writes the last finished document to the current Device.</summary>
        Public Sub PrintDoc()
            If mLastDoc Is Nothing Then Exit Sub
            StubSpool.WriteDoc(Device, ".txt", New System.Text.UTF8Encoding(False).GetBytes(mLastDoc))
        End Sub

        Public Property CtlText As String
            Get
                Return mCtlText
            End Get
            Set(value As String)
                mCtlText = value
                If String.Equals(FontName, "control", StringComparison.OrdinalIgnoreCase) Then
                    If value = "C" Then AddLine("[CUT]")
                Else
                    PutText(value)
                End If
            End Set
        End Property

        Public Property Paragraph As String
            Get
                Return mParagraph
            End Get
            Set(value As String)
                mParagraph = value
                If Not String.Equals(FontName, "control", StringComparison.OrdinalIgnoreCase) Then PutText(value & vbLf)
            End Set
        End Property

        Public Property Picture As Image
            Get
                Return mPicture
            End Get
            Set(value As Image)
                mPicture = value
                AddLine("[PICTURE]")
            End Set
        End Property

        Public Sub NewPage()
            AddLine("[PAGE]")
        End Sub

        Public Sub DrawLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double)
            AddLine(New String("-"c, 32))
        End Sub

        Public Sub AddTable(format As String, header As String, body As String, Optional headerShade As Object = Nothing,
                            Optional bodyShade As Object = Nothing, Optional append As Boolean = False)
            If header <> "" AndAlso Not append Then TableRows(header)
            TableRows(body)
        End Sub

        Private Sub TableRows(psRows As String)
            If psRows = "" Then Exit Sub
            Dim lcCell As Char = If(TableSep.Length > 0, TableSep(0), "|"c)
            Dim lcRow As Char = If(TableSep.Length > 1, TableSep(1), ";"c)
            Dim la() As String = (psRows & "").Split(lcRow)
            Dim n As Integer = la.Length
            If n > 1 AndAlso la(n - 1) = "" Then n -= 1
            For i As Integer = 0 To n - 1
                AddLine(String.Join(" | ", la(i).Split(lcCell)))
            Next
        End Sub

        ''' <summary>Continues the current line; each line break in psText ends a line.</summary>
        Private Sub PutText(psText As String)
            If mDoc Is Nothing Then Exit Sub
            Dim la() As String = (psText & "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(CChar(vbLf))
            For i As Integer = 0 To la.Length - 1
                If i > 0 Then EndLine()
                mLine &= la(i)
            Next
        End Sub

        ''' <summary>Ends any unfinished line, then writes psLine as a line of its own.</summary>
        Private Sub AddLine(psLine As String)
            If mDoc Is Nothing Then Exit Sub
            If mLine <> "" Then EndLine()
            mLine = psLine
            EndLine()
        End Sub

        Private Sub EndLine()
            mDoc.Add(mLine)
            mLine = ""
        End Sub
    End Class
End Namespace

Namespace Global.VSPrinter8Lib
    Public Enum TextAlignSettings
        taLeftTop = 0
        taCenterBottom = 4
        taLeftMiddle = 6
        taCenterMiddle = 7
        taJustTop = 9
        taJustMiddle = 11
    End Enum

    Public Enum TableBorderSettings
        tbNone = 0
        tbTop = 2
        tbTopBottom = 3
        tbBox = 4
        tbAll = 7
        tbBelowHeader = 10
    End Enum

    Public Enum OrientationSettings
        orPortrait = 0
    End Enum
End Namespace
