' Stand-in for ComponentOne's C1FlexGrid (C1.Win.C1FlexGrid, its Classic grid C1FlexGridClassic),
' C1Sizer (C1SizerLight) and the C1.Win.C1Command namespace. The grid holds real cells in memory
' (nothing is drawn); only the members the program uses are here. Defaults are 50 rows, 10 columns,
' 1 fixed row and 1 fixed column; fewer rows or columns than fixed ones lower the fixed count. The
' text of a cell range is its cells joined by vbTab and its rows by vbCr, the tab-separated form
' AddItem takes. Empty cells hold Nothing. SaveGrid/LoadGrid read and write CSV; SaveExcel and
' LoadExcel write and read the same CSV (UTF-8), not a real Excel workbook, and ignore the sheet.
Namespace Global.C1.Win.C1FlexGrid
    Public Enum TextAlignEnum
        LeftCenter = 1
        CenterCenter = 4
        RightCenter = 7
        GeneralCenter = 10
    End Enum

    Public Enum AggregateEnum
        Sum = 2
    End Enum

    Public Enum FileFormatEnum
        TextComma = 0
    End Enum

    <Flags>
    Public Enum FileFlags
        None = 0
        IncludeFixedCells = 1
    End Enum

    Public Enum HighLightEnum
        Never = 0
        Always = 1
        WithFocus = 2
    End Enum

    Public Class Column
        Friend Grid As Classic.C1FlexGridClassic
        Private mCaption As String = ""
        Public Property Name As String = ""
        Public Property TextAlign As TextAlignEnum = TextAlignEnum.GeneralCenter
        Public Property TextAlignFixed As TextAlignEnum = TextAlignEnum.CenterCenter
        Public Property Width As Integer = -1
        Friend Hidden As Boolean
        Friend Data As Object

        ''' <summary>The caption is the text of the column's cell in the first fixed row.</summary>
        Public Property Caption As String
            Get
                If Grid.FixedRows > 0 AndAlso Grid.Rows > 0 Then Return Grid(0, Grid.ColumnCollection.IndexOf(Me)) & ""
                Return mCaption
            End Get
            Set(value As String)
                If Grid.FixedRows > 0 AndAlso Grid.Rows > 0 Then Grid(0, Grid.ColumnCollection.IndexOf(Me)) = value Else mCaption = value
            End Set
        End Property
    End Class

    Public Class ColumnCollection
        Private ReadOnly mGrid As Classic.C1FlexGridClassic
        Friend ReadOnly Items As New List(Of Column)

        Friend Sub New(pGrid As Classic.C1FlexGridClassic)
            mGrid = pGrid
        End Sub

        Default Public ReadOnly Property Item(i As Integer) As Column
            Get
                Return Items(i)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>The index of the column with this Name (case-insensitive), or -1.</summary>
        Public Function IndexOf(psName As String) As Integer
            Return Items.FindIndex(Function(c) String.Equals(c.Name, psName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function IndexOf(pCol As Column) As Integer
            Return Items.IndexOf(pCol)
        End Function

        ''' <summary>Removes the column and its cells.</summary>
        Public Sub Remove(i As Integer)
            mGrid.RemoveCol(i)
        End Sub
    End Class
End Namespace

Namespace Global.C1.Win.C1FlexGrid.Classic
    Public Enum CellPropertySettings
        flexcpText = 0
        flexcpBackColor = 6
        flexcpForeColor = 7
    End Enum

    Public Enum SelModeSettings
        flexSelectionFree = 0
        flexSelectionByRow = 1
        flexSelectionListBox = 3
    End Enum

    Public Enum ExplorerBarSettings
        flexExNone = 0
    End Enum

    Public Enum EditableSettings
        flexEDNone = 0
    End Enum

    Public Enum OutlineBarSettings
        flexOutlineBarNone = 0
    End Enum

    Public Enum MergeSettings
        flexMergeNever = 0
    End Enum

    Public Enum SortSettings
        flexSortNone = 0
    End Enum

    Public Enum GridStyleSettings
        flexGridNone = 0
    End Enum

    Public Class C1FlexGridClassic
        Inherits System.Windows.Forms.Control
        Implements System.ComponentModel.ISupportInitialize

        Private Class GridCell
            Public Value As Object
            Public BackColor As Color = Color.Empty
            Public ForeColor As Color = Color.Empty
        End Class

        Private Class GridRow
            Public Cells As New List(Of GridCell)
            Public Hidden, Selected, Subtotal, Collapsed As Boolean
            Public Data As Object
            Public Height As Integer = -1
            Public Level As Integer
        End Class

        Private ReadOnly mRows As New List(Of GridRow)
        Private mFixedRows As Integer = 1
        Private mColumnInfo As String = ""

        Public ReadOnly Property ColumnCollection As C1.Win.C1FlexGrid.ColumnCollection
        Public Property FixedCols As Integer = 1
        Public Property Row As Integer = 1
        Public Property Col As Integer = 1
        Public Property TopRow As Integer
        Public Property ExtendLastCol As Boolean
        Public Property GridColorFixed As Color
        Public Property TreeColor As Color
        Public Property NodeClosedPicture As Image
        Public Property NodeOpenPicture As Image
        Public Property OutlineCol As Integer
        Public Property SelectionMode As SelModeSettings
        Public Property Editable As EditableSettings
        Public Property ExplorerBar As ExplorerBarSettings
        Public Property OutlineBar As OutlineBarSettings
        Public Property MergeCells As MergeSettings
        Public Property Sort As SortSettings
        Public Property GridLines As GridStyleSettings
        Public Property HighLight As C1.Win.C1FlexGrid.HighLightEnum
        ''' <summary>
        ''' EditText is only stored in this stub, whereas the real grid gets and sets the text of
        ''' its cell editor.
        ''' </summary>
        Public Property EditText As String = ""

        Public Sub New()
            ColumnCollection = New C1.Win.C1FlexGrid.ColumnCollection(Me)
            Cols = 10
            Rows = 50
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        ''' <summary>Designer layout "cols,fixedCols,...": sets Cols and FixedCols.</summary>
        Public Property ColumnInfo As String
            Get
                Return mColumnInfo
            End Get
            Set(value As String)
                mColumnInfo = value
                Dim la() As String = (value & "").Split(","c)
                If la.Length > 0 AndAlso IsNumeric(la(0)) Then Cols = CInt(la(0))
                If la.Length > 1 AndAlso IsNumeric(la(1)) Then FixedCols = CInt(la(1))
            End Set
        End Property

        Public Property Rows As Integer
            Get
                Return mRows.Count
            End Get
            Set(value As Integer)
                If mFixedRows > value Then mFixedRows = value
                Do While mRows.Count > value
                    mRows.RemoveAt(mRows.Count - 1)
                Loop
                Do While mRows.Count < value
                    mRows.Add(NewRow())
                Loop
            End Set
        End Property

        Public Property Cols As Integer
            Get
                Return ColumnCollection.Count
            End Get
            Set(value As Integer)
                If FixedCols > value Then FixedCols = value
                Do While Cols > value
                    RemoveCol(Cols - 1)
                Loop
                Do While Cols < value
                    ColumnCollection.Items.Add(New C1.Win.C1FlexGrid.Column With {.Grid = Me})
                    For Each r In mRows
                        r.Cells.Add(New GridCell)
                    Next
                Loop
            End Set
        End Property

        ''' <summary>Fixed rows; more fixed rows than rows adds rows.</summary>
        Public Property FixedRows As Integer
            Get
                Return mFixedRows
            End Get
            Set(value As Integer)
                mFixedRows = value
                If Rows < value Then Rows = value
            End Set
        End Property

        Private Function NewRow() As GridRow
            Dim r As New GridRow
            For i As Integer = 1 To Cols
                r.Cells.Add(New GridCell)
            Next
            Return r
        End Function

        Friend Sub RemoveCol(piCol As Integer)
            ColumnCollection.Items.RemoveAt(piCol)
            For Each r In mRows
                r.Cells.RemoveAt(piCol)
            Next
        End Sub

        Default Public Property Item(piRow As Integer, piCol As Integer) As Object
            Get
                Return mRows(piRow).Cells(piCol).Value
            End Get
            Set(value As Object)
                mRows(piRow).Cells(piCol).Value = value
            End Set
        End Property

        ''' <summary>Text: the range's cells (tab between cells, CR between rows); colours: the first cell's.
        ''' Setting applies to every cell of the range.</summary>
        Public Property Cell(setting As CellPropertySettings, row1 As Integer, col1 As Integer, Optional row2 As Integer = -1, Optional col2 As Integer = -1) As Object
            Get
                If row2 < 0 Then row2 = row1
                If col2 < 0 Then col2 = col1
                Select Case setting
                    Case CellPropertySettings.flexcpBackColor : Return mRows(row1).Cells(col1).BackColor
                    Case CellPropertySettings.flexcpForeColor : Return mRows(row1).Cells(col1).ForeColor
                End Select
                Dim lsRows As New List(Of String)
                For Each lr In mRows.GetRange(row1, row2 - row1 + 1)
                    lsRows.Add(String.Join(vbTab, Enumerable.Range(col1, col2 - col1 + 1).Select(Function(c) lr.Cells(c).Value & "")))
                Next
                Return String.Join(vbCr, lsRows)
            End Get
            Set(value As Object)
                If row2 < 0 Then row2 = row1
                If col2 < 0 Then col2 = col1
                For r As Integer = row1 To row2
                    For c As Integer = col1 To col2
                        Dim x As GridCell = mRows(r).Cells(c)
                        Select Case setting
                            Case CellPropertySettings.flexcpBackColor : x.BackColor = CType(value, Color)
                            Case CellPropertySettings.flexcpForeColor : x.ForeColor = CType(value, Color)
                            Case Else : x.Value = value
                        End Select
                    Next
                Next
            End Set
        End Property

        ''' <summary>Adds a row at the end, or inserts it before piRow; cells come from the tab-separated
        ''' text, extra pieces are dropped.</summary>
        Public Sub AddItem(psItem As String, Optional piRow As Integer = -1)
            Dim r As GridRow = NewRow()
            Dim la() As String = (psItem & "").Split(CChar(vbTab))
            For c As Integer = 0 To Math.Min(la.Length, Cols) - 1
                If la(c) <> "" Then r.Cells(c).Value = la(c)
            Next
            If piRow < 0 OrElse piRow >= Rows Then mRows.Add(r) Else mRows.Insert(piRow, r)
        End Sub

        Public Sub RemoveItem(piRow As Integer)
            mRows.RemoveAt(piRow)
        End Sub

        ''' <summary>The first row from piRow on whose cell in piCol has exactly this text, or -1.</summary>
        Public Function FindRow(psItem As String, piRow As Integer, piCol As Integer) As Integer
            For r As Integer = Math.Max(piRow, 0) To Rows - 1
                If (mRows(r).Cells(piCol).Value & "") = (psItem & "") Then Return r
            Next
            Return -1
        End Function

        ''' <summary>Sum of the numeric cells of the range.</summary>
        Public Function Aggregate(pFunction As C1.Win.C1FlexGrid.AggregateEnum, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer) As Double
            Dim ld As Double = 0
            For r As Integer = row1 To row2
                For c As Integer = col1 To col2
                    Dim v As Object = mRows(r).Cells(c).Value
                    If v IsNot Nothing AndAlso IsNumeric(v) Then ld += CDbl(v)
                Next
            Next
            Return ld
        End Function

        ''' <summary>Nothing is drawn, so there is no width to fit.</summary>
        Public Shadows Sub AutoSize(col1 As Integer, col2 As Integer)
        End Sub

        ''' <summary>
        ''' pFormat is ignored and the output is always comma-separated, whereas the real grid takes
        ''' the separator from the format it is given.
        ''' </summary>
        Public Sub SaveGrid(psFile As String, pFormat As C1.Win.C1FlexGrid.FileFormatEnum, pFlags As C1.Win.C1FlexGrid.FileFlags, pEncoding As System.Text.Encoding)
            Dim r0 As Integer = If((pFlags And C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells) <> 0, 0, FixedRows)
            Dim c0 As Integer = If((pFlags And C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells) <> 0, 0, FixedCols)
            Dim sb As New System.Text.StringBuilder
            For Each lr In mRows.Skip(r0)
                sb.Append(String.Join(",", lr.Cells.Skip(c0).Select(Function(x) CsvField(x.Value & ""))))
                sb.Append(vbCrLf)
            Next
            IO.File.WriteAllText(psFile, sb.ToString, pEncoding)
        End Sub

        Private Shared Function CsvField(s As String) As String
            If s.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return s
            Return """" & s.Replace("""", """""") & """"
        End Function

        ''' <summary>Reads a CSV file; the grid takes its size (plus the fixed rows and columns when they
        ''' are not in the file).</summary>
        Public Sub LoadGrid(psFile As String, pFormat As C1.Win.C1FlexGrid.FileFormatEnum, pFlags As C1.Win.C1FlexGrid.FileFlags, pEncoding As System.Text.Encoding)
            Dim r0 As Integer = If((pFlags And C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells) <> 0, 0, FixedRows)
            Dim c0 As Integer = If((pFlags And C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells) <> 0, 0, FixedCols)
            Dim lRows As New List(Of List(Of String))
            Using p As New Microsoft.VisualBasic.FileIO.TextFieldParser(psFile, pEncoding)
                p.SetDelimiters(",")
                p.HasFieldsEnclosedInQuotes = True
                p.TrimWhiteSpace = False
                Do Until p.EndOfData
                    lRows.Add(p.ReadFields.ToList)
                Loop
            End Using
            Rows = r0
            Cols = c0 + If(lRows.Count = 0, 0, lRows.Max(Function(x) x.Count))
            Rows = r0 + lRows.Count
            For r As Integer = 0 To lRows.Count - 1
                For c As Integer = 0 To lRows(r).Count - 1
                    mRows(r0 + r).Cells(c0 + c).Value = lRows(r)(c)
                Next
            Next
        End Sub

        Public Sub SaveExcel(psFile As String, pFlags As C1.Win.C1FlexGrid.FileFlags)
            SaveGrid(psFile, C1.Win.C1FlexGrid.FileFormatEnum.TextComma, pFlags, System.Text.Encoding.UTF8)
        End Sub

        Public Sub SaveExcel(psFile As String, psSheet As String, pFlags As C1.Win.C1FlexGrid.FileFlags)
            SaveExcel(psFile, pFlags)
        End Sub

        Public Sub LoadExcel(psFile As String, pFlags As C1.Win.C1FlexGrid.FileFlags)
            LoadGrid(psFile, C1.Win.C1FlexGrid.FileFormatEnum.TextComma, pFlags, System.Text.Encoding.UTF8)
        End Sub

        Public Sub LoadExcel(psFile As String, psSheet As String, pFlags As C1.Win.C1FlexGrid.FileFlags)
            LoadExcel(psFile, pFlags)
        End Sub

        Public Property ColHidden(piCol As Integer) As Boolean
            Get
                Return ColumnCollection(piCol).Hidden
            End Get
            Set(value As Boolean)
                ColumnCollection(piCol).Hidden = value
            End Set
        End Property

        Public Property ColData(piCol As Integer) As Object
            Get
                Return ColumnCollection(piCol).Data
            End Get
            Set(value As Object)
                ColumnCollection(piCol).Data = value
            End Set
        End Property

        Public Property RowHidden(piRow As Integer) As Boolean
            Get
                Return mRows(piRow).Hidden
            End Get
            Set(value As Boolean)
                mRows(piRow).Hidden = value
            End Set
        End Property

        Public Property RowData(piRow As Integer) As Object
            Get
                Return mRows(piRow).Data
            End Get
            Set(value As Object)
                mRows(piRow).Data = value
            End Set
        End Property

        ''' <summary>-1 is the default height.</summary>
        Public Property RowHeight(piRow As Integer) As Integer
            Get
                Return mRows(piRow).Height
            End Get
            Set(value As Integer)
                mRows(piRow).Height = value
            End Set
        End Property

        Public Property IsSelected(piRow As Integer) As Boolean
            Get
                Return mRows(piRow).Selected
            End Get
            Set(value As Boolean)
                mRows(piRow).Selected = value
            End Set
        End Property

        Public ReadOnly Property SelectedRows As Integer
            Get
                Return mRows.Where(Function(r) r.Selected).Count
            End Get
        End Property

        ''' <summary>Moves the cursor to (row1, col1) and makes rows row1 to row2 the selected rows.</summary>
        Public Overloads Sub [Select](row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer)
            Row = row1 : Col = col1
            For r As Integer = 0 To Rows - 1
                mRows(r).Selected = (r >= Math.Min(row1, row2) AndAlso r <= Math.Max(row1, row2))
            Next
        End Sub

        Public Property IsSubtotal(piRow As Integer) As Boolean
            Get
                Return mRows(piRow).Subtotal
            End Get
            Set(value As Boolean)
                mRows(piRow).Subtotal = value
            End Set
        End Property

        Public Property IsCollapsed(piRow As Integer) As Boolean
            Get
                Return mRows(piRow).Collapsed
            End Get
            Set(value As Boolean)
                mRows(piRow).Collapsed = value
            End Set
        End Property

        Public Property RowOutlineLevel(piRow As Integer) As Integer
            Get
                Return mRows(piRow).Level
            End Get
            Set(value As Integer)
                mRows(piRow).Level = value
            End Set
        End Property

        ''' <summary>Shows the outline down to piLevel: subtotal rows at that level or deeper are collapsed,
        ''' the others expanded (-1 expands all).</summary>
        Public Sub Outline(piLevel As Integer)
            For Each r In mRows.Where(Function(x) x.Subtotal)
                r.Collapsed = piLevel >= 0 AndAlso r.Level >= piLevel
            Next
        End Sub
    End Class
End Namespace

Namespace Global.C1.Win.C1Sizer
    Public Class C1SizerLight
        Inherits System.ComponentModel.Component
        Implements System.ComponentModel.ISupportInitialize

        Public Sub New(pContainer As System.ComponentModel.IContainer)
            pContainer.Add(Me)
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        ''' <summary>Would scale the form's controls as it is resized; the server's forms keep their size.</summary>
        Public Sub SetAutoResize(pForm As Form, pbAutoResize As Boolean)
        End Sub
    End Class
End Namespace

Namespace Global.C1.Win.C1Command
    ''' <summary>Only here so that `Imports C1.Win.C1Command` compiles; the program uses nothing from it.</summary>
    Friend Module C1CommandImportOnly
    End Module
End Namespace
