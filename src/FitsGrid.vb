' Wraps a ComponentOne C1FlexGridClassic control so the rest of the program can work with cells,
' columns, colors and row data through one object. Out-of-range indexes return a fallback value or
' are ignored instead of reaching the control. Each overload that takes a column name resolves it
' with ColumnIndex and passes the index to the index overload, so an unknown name ends in that
' same fallback. Loaders fill the grid from CSV, Excel, ADODB recordsets and the program's own
' recordset types by appending empty rows and writing each cell through Item. A multi-select mode
' keeps clicked row indexes in a dictionary and paints those rows. Option Compare Text makes
' string comparisons here, such as Select Case on the format prefix, case-insensitive. Option
' Strict Off allows the late-bound and implicit conversions that several members rely on.
Option Compare Text
Option Strict Off
''' <summary>
''' FitsGrid
''' </summary>
Public Class FitsGrid
    ''' <summary>
    ''' Standard C1FlexGrid Control with "Classic" property.
    ''' </summary>
    Private _Grid As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    ''' <summary>
    ''' FitsGrid.New
    ''' </summary>
    ''' <remarks>This function is to instance.</remarks>
    Public Sub New()
        ' The parameterless constructor makes its own control rather than wrapping one from a
        ' form. OutlineCol = 0 puts the outline tree in the first column. Both constructors set
        ' this.
        _Grid = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
        _Grid.OutlineCol = 0
    End Sub

    ''' <summary>
    ''' Wraps a control the caller already owns, so changes made through this object and through the
    ''' caller's reference act on the same grid.
    ''' </summary>
    Public Sub New(ByRef pGrid As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic)
        _Grid = pGrid
        _Grid.OutlineCol = 0
    End Sub
    ''' <summary>Can use normal C1FlexGrid Property</summary>
    Public Property Grid() As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
        Get
            ' Direct access for anything the wrapper does not expose. Setting it swaps the wrapped
            ' control without the OutlineCol = 0 the constructors apply. A Click handler added by
            ' MultiSelectMode stays on whichever control was wrapped when the mode was turned on.
            Return _Grid
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic)
            _Grid = value
        End Set
    End Property
    ''' <summary>
    ''' Cols of the grid.
    ''' </summary>
    Public Property Cols() As Integer
        Get
            Return _Grid.Cols
        End Get
        Set(ByVal value As Integer)
            _Grid.Cols = value
        End Set
    End Property
    ''' <summary>
    ''' FixedCols of the grid.
    ''' </summary>
    Public Property FixedCols() As Integer
        Get
            Return _Grid.FixedCols
        End Get
        Set(ByVal value As Integer)
            _Grid.FixedCols = value
        End Set
    End Property
    ''' <summary>
    ''' Rows of the grid.
    ''' </summary>
    Public Property Rows() As Integer
        Get
            Return _Grid.Rows
        End Get
        Set(ByVal value As Integer)
            _Grid.Rows = value
        End Set
    End Property
    ''' <summary>
    ''' FixedRows of the grid.
    ''' </summary>
    Public Property FixedRows() As Integer
        Get
            Return _Grid.FixedRows
        End Get
        Set(ByVal value As Integer)
            _Grid.FixedRows = value
        End Set
    End Property
    ''' <summary>
    ''' Current Column.
    ''' </summary>
    Public Property Col() As Integer
        Get
            Return _Grid.Col
        End Get
        Set(ByVal value As Integer)
            _Grid.Col = value
        End Set
    End Property
    ''' <summary>
    ''' Column Index from Column Name
    ''' </summary>
    Default Public ReadOnly Property ColumnIndex(ByVal psColName As String) As Integer
        Get
            ' This is the class's Default property, so fg("Qty") gives a column index, not a cell
            ' value. A name that is not found gives a negative index, which is what the < 0 checks
            ' elsewhere in the class test for.
            Return _Grid.ColumnCollection.IndexOf(psColName)
        End Get
    End Property
    ''' <summary>
    ''' Current Row.
    ''' </summary>
    Public Property Row() As Integer
        Get
            Return _Grid.Row
        End Get
        Set(ByVal value As Integer)
            _Grid.Row = value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Cell Value
    ''' </summary>
    Public Property Item(ByVal piRow As Integer, ByVal piCol As Integer) As String
        Get
            ' A row or column outside 0..Rows-1 or 0..Cols-1 returns "" instead of throwing. For
            ' example, with Rows = 5, piRow = 5 is above LastRow = 4 and returns "". The control
            ' returns an Object, and Option Strict Off converts it to String.
            If piCol < 0 OrElse piCol > LastCol Then Return ""
            If piRow < 0 OrElse piRow > LastRow Then Return ""
            Return _Grid.Item(piRow, piCol)
        End Get
        Set(ByVal value As String)
            ' Writes outside the grid are dropped without notice. Loaders depend on this: a field
            ' with no matching column, index -1, is simply not stored.
            If piCol < 0 OrElse piCol > LastCol Then Exit Property
            If piRow < 0 OrElse piRow > LastRow Then Exit Property
            _Grid.Item(piRow, piCol) = value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Cell Value
    ''' </summary>
    Public Property Item(ByVal piRow As Integer, ByVal psColName As String) As String
        Get
            ' The name goes through ColumnIndex. An unknown name gives a negative index, so a read
            ' returns "" and a write does nothing.
            Return Item(piRow, Me.ColumnIndex(psColName))
        End Get
        Set(ByVal value As String)
            Item(piRow, Me.ColumnIndex(psColName)) = value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Grid String Format like
    ''' &lt;Column1|&gt;Column2|^Column3
    ''' </summary>
    Public Property FormatString() As String
        Get
            ' The getter joins only the column captions with "|". Alignment prefixes are not
            ' written back, so setting the value you just read makes every column LeftCenter. For
            ' example, setting "<A|>B" and reading it back gives "A|B".
            Dim lsFS As String = ""
            For liIdx As Integer = 0 To _Grid.Cols - 1
                If liIdx > 0 Then lsFS += "|"
                lsFS += _Grid.ColumnCollection(liIdx).Caption
            Next
            Return lsFS
        End Get
        Set(ByVal value As String)
            ' At least one row must exist before it can become the single fixed header row.
            ' FixedRows is forced to 1 whatever it was before.
            If _Grid.Rows = 0 Then _Grid.Rows = 1
            _Grid.FixedRows = 1
            ' An empty format string removes every column.
            If value = "" Then
                _Grid.Cols = 0
            Else
                Dim lsStr As String
                ' The number of pieces becomes the column count, so a trailing "|" adds one column
                ' with an empty caption. For example, "A|B|" gives 3 columns.
                Dim lsColumnString() As String = value.Split(New Char() {"|"c})
                _Grid.Cols = lsColumnString.Count
                For ViCol As Integer = 0 To lsColumnString.Count - 1
                    ' Mid is 1-based and returns "" for an empty piece, so an empty caption falls
                    ' to Case Else and is left-aligned.
                    lsStr = Mid(lsColumnString(ViCol), 1, 1)
                    Select Case lsStr
                        Case "<"
                            ' Only one leading character is removed. For example, "<<A" gets left
                            ' alignment and the caption "<A".
                            lsColumnString(ViCol) = Mid(lsColumnString(ViCol), 2)
                            _Grid.ColumnCollection(ViCol).TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter
                        Case ">"
                            lsColumnString(ViCol) = Mid(lsColumnString(ViCol), 2)
                            _Grid.ColumnCollection(ViCol).TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.RightCenter
                        Case "^"
                            lsColumnString(ViCol) = Mid(lsColumnString(ViCol), 2)
                            _Grid.ColumnCollection(ViCol).TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter
                        Case Else
                            ' With no prefix, the whole piece is the caption and the column is
                            ' still set to LeftCenter.
                            _Grid.ColumnCollection(ViCol).TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter
                    End Select
                    ' Only Caption is set here. Column Names, which ColNames and ColumnName
                    ' handle, stay as they were.
                    _Grid.ColumnCollection(ViCol).Caption = lsColumnString(ViCol)
                Next
            End If

        End Set
    End Property
    ''' <summary>
    ''' Get/Set Column FixedTextAlign
    ''' </summary>
    Public Property FixedColAlign(ByVal piCol As Integer) As C1.Win.C1FlexGrid.TextAlignEnum
        Get
            ' Out-of-range columns read back as CenterCenter. ColAlign returns GeneralCenter in
            ' the same case and ColWidth returns -1, so each property has its own fallback.
            If piCol < 0 OrElse piCol > LastCol Then Return C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter
            Return _Grid.ColumnCollection(piCol).TextAlignFixed
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.TextAlignEnum)
            If piCol < 0 OrElse piCol > LastCol Then Exit Property
            _Grid.ColumnCollection(piCol).TextAlignFixed = value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Column FixedTextAlign
    ''' </summary>
    Public Property FixedColAlign(ByVal psColName As String) As C1.Win.C1FlexGrid.TextAlignEnum
        Get
            Return FixedColAlign(Me.ColumnIndex(psColName))
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.TextAlignEnum)
            FixedColAlign(Me.ColumnIndex(psColName)) = value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Column TextAlign
    ''' </summary>
    Public Property ColAlign(ByVal piCol As Integer) As C1.Win.C1FlexGrid.TextAlignEnum
        Get
            ' The check piCol >= Cols matches piCol > LastCol used elsewhere, because LastCol =
            ' Cols - 1.
            If piCol >= _Grid.Cols OrElse piCol < 0 Then Return C1.Win.C1FlexGrid.TextAlignEnum.GeneralCenter
            Return _Grid.ColumnCollection(piCol).TextAlign
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.TextAlignEnum)
            If piCol < 0 OrElse piCol >= _Grid.Cols Then Exit Property
            _Grid.ColumnCollection(piCol).TextAlign = value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Column TextAlign
    ''' </summary>
    Public Property ColAlign(ByVal psColName As String) As C1.Win.C1FlexGrid.TextAlignEnum
        Get
            Return ColAlign(Me.ColumnIndex(psColName))
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.TextAlignEnum)
            ColAlign(Me.ColumnIndex(psColName)) = value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Column Width
    ''' </summary>
    Public Property ColWidth(ByVal piCol As Integer) As Integer
        Get
            ' -1 marks an invalid column, so a caller can tell it apart from a real width.
            If piCol < 0 OrElse piCol >= _Grid.Cols Then Return -1
            Return _Grid.ColumnCollection(piCol).Width
        End Get
        Set(ByVal value As Integer)
            If piCol < 0 OrElse piCol >= _Grid.Cols Then Exit Property
            _Grid.ColumnCollection(piCol).Width = value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Column Width
    ''' </summary>
    Public Property ColWidth(ByVal psColName As String) As Integer
        Get
            Return ColWidth(Me.ColumnIndex(psColName))
        End Get
        Set(ByVal value As Integer)
            ColWidth(Me.ColumnIndex(psColName)) = value
        End Set
    End Property
    ''' <summary>
    ''' The Last Column Index
    ''' </summary>
    Public ReadOnly Property LastCol() As Integer
        Get
            ' With no columns this is -1, so loops written as 0 To LastCol run zero times.
            Return _Grid.Cols - 1
        End Get
    End Property
    ''' <summary>
    ''' The Last Row Index
    ''' </summary>
    Public ReadOnly Property LastRow() As Integer
        Get
            Return _Grid.Rows - 1
        End Get
    End Property
    ''' <summary>
    ''' AutoSize
    ''' </summary>
    Public Sub AutoSize(Optional ByVal piColB As Integer = 0, Optional ByVal piColE As Integer = -1)
        ' -1 means "through the last column", and a larger end is cut back to LastCol. For
        ' example, with 5 columns AutoSize(2, 99) becomes AutoSize(2, 4). piColB is passed on
        ' unchecked.
        If piColE = -1 Then piColE = LastCol
        If piColE > LastCol Then piColE = LastCol
        _Grid.AutoSize(piColB, piColE)
    End Sub
    ''' <summary>
    ''' Set Row Background Color
    ''' </summary>
    Public Sub SetRowBackColor(ByVal piRow As Integer, ByVal pColor As System.Drawing.Color)
        ' This short form starts at FixedCols, so header columns keep their color, and the end of
        ' -1 becomes LastCol below.
        SetRowBackColor(pColor, piRow, _Grid.FixedCols, -1)
    End Sub
    ''' <summary>
    ''' Set Row Background Color
    ''' </summary>
    Public Sub SetRowBackColor(ByVal pColor As System.Drawing.Color, ByVal piRow As Integer, Optional ByVal piColB As Integer = 0, Optional ByVal piColE As Integer = -1)
        ' A negative or too-large end becomes LastCol, and a negative begin becomes 0. For
        ' example, with 6 columns SetRowBackColor(c, 3, 1, 10) colors columns 1 to 5 of row 3.
        ' piRow is not range-checked here.
        If piColE > LastCol OrElse piColE < 0 Then piColE = LastCol
        If piColB < 0 Then piColB = 0
        ' Setting Cell with a property code applies that one property to every cell in the
        ' rectangle from row, colB to row, colE in one call.
        _Grid.Cell(C1.Win.C1FlexGrid.Classic.CellPropertySettings.flexcpBackColor, piRow, piColB, piRow, piColE) = pColor
    End Sub
    ''' <summary>
    ''' Set Column BackColor
    ''' </summary>
    Public Sub SetColBackColor(ByVal piCol As Integer, ByVal pColor As System.Drawing.Color)
        ' Starts at FixedRows so the header row keeps its color. The end of -1 becomes LastRow.
        SetColBackColor(pColor, piCol, _Grid.FixedRows, -1)
    End Sub
    ''' <summary>
    ''' Set Column BackColor
    ''' </summary>
    Public Sub SetColBackColor(ByVal pColor As System.Drawing.Color, ByVal piCol As Integer, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        ' Same clamping as the row version, applied to rows. For example, with Rows = 8 an end of
        ' -1 or 20 becomes 7.
        If piRowE > LastRow OrElse piRowE < 0 Then piRowE = LastRow
        If piRowB < 0 Then piRowB = 0
        _Grid.Cell(C1.Win.C1FlexGrid.Classic.CellPropertySettings.flexcpBackColor, piRowB, piCol, piRowE, piCol) = pColor
    End Sub
    ''' <summary>
    ''' Set Column BackColor
    ''' </summary>
    Public Sub SetColBackColor(ByVal psColName As String, ByVal pColor As System.Drawing.Color)
        ' The name is resolved to an index and the call goes to the index form, which starts below
        ' the fixed rows.
        Call SetColBackColor(Me.ColumnIndex(psColName), pColor)
    End Sub
    ''' <summary>
    ''' Set Column BackColor
    ''' </summary>
    Public Sub SetColBackColor(ByVal pColor As System.Drawing.Color, ByVal psColName As String, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        Call SetColBackColor(pColor, Me.ColumnIndex(psColName), piRowB, piRowE)
    End Sub
    ''' <summary>
    ''' Set Row ForeColor
    ''' </summary>
    Public Sub SetRowForeColor(ByVal piRow As Integer, ByVal pColor As System.Drawing.Color)
        ' The ForeColor methods mirror the BackColor ones: the short forms skip fixed columns or
        ' rows, and the long forms clamp the range the same way.
        SetRowForeColor(pColor, piRow, _Grid.FixedCols, -1)
    End Sub
    ''' <summary>
    ''' Set Row ForeColor
    ''' </summary>
    Public Sub SetRowForeColor(ByVal pColor As System.Drawing.Color, ByVal piRow As Integer, Optional ByVal piColB As Integer = 0, Optional ByVal piColE As Integer = -1)
        ' A negative or too-large end becomes LastCol, and a negative begin becomes 0, before
        ' flexcpForeColor is applied across the row segment.
        If piColE > LastCol OrElse piColE < 0 Then piColE = LastCol
        If piColB < 0 Then piColB = 0
        _Grid.Cell(C1.Win.C1FlexGrid.Classic.CellPropertySettings.flexcpForeColor, piRow, piColB, piRow, piColE) = pColor
    End Sub
    ''' <summary>
    ''' Set Column ForeColor
    ''' </summary>
    Public Sub SetColForeColor(ByVal piCol As Integer, ByVal pColor As System.Drawing.Color)
        SetColForeColor(pColor, piCol, _Grid.FixedRows, -1)
    End Sub
    ''' <summary>
    ''' Set Column ForeColor
    ''' </summary>
    Public Sub SetColForeColor(ByVal pColor As System.Drawing.Color, ByVal piCol As Integer, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        ' The row range is clamped as in SetColBackColor, and the column index is passed on as
        ' given.
        If piRowE > LastRow OrElse piRowE < 0 Then piRowE = LastRow
        If piRowB < 0 Then piRowB = 0
        _Grid.Cell(C1.Win.C1FlexGrid.Classic.CellPropertySettings.flexcpForeColor, piRowB, piCol, piRowE, piCol) = pColor
    End Sub
    ''' <summary>
    ''' Set Column ForeColor
    ''' </summary>
    Public Sub SetColForeColor(ByVal psColName As String, ByVal pColor As System.Drawing.Color)
        Call SetColForeColor(Me.ColumnIndex(psColName), pColor)
    End Sub
    ''' <summary>
    ''' Set Column ForeColor
    ''' </summary>
    Public Sub SetColForeColor(ByVal pColor As System.Drawing.Color, ByVal psColName As String, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        Call SetColForeColor(pColor, Me.ColumnIndex(psColName), piRowB, piRowE)
    End Sub
    ''' <summary>
    ''' Sum a Column
    ''' </summary>
    Public Function SumColumn(ByVal pCol As Integer, Optional ByVal pRow1 As Integer = -1, Optional ByVal pRow2 As Integer = -1) As Decimal
        ' By default the sum starts at the first non-fixed row and runs to LastRow. For example,
        ' with FixedRows = 1 and Rows = 4 it adds rows 1 to 3. Each cell goes through ValFS and is
        ' added into a Decimal. Cells are read from the control directly, not through the guarded
        ' Item property.
        If pRow1 = -1 Then pRow1 = _Grid.FixedRows
        If pRow2 = -1 Then pRow2 = LastRow
        Dim ldAmtV As Decimal = 0
        For liRow As Integer = pRow1 To pRow2
            ldAmtV += ValFS(_Grid.Item(liRow, pCol))
        Next
        Return ldAmtV
    End Function
    ''' <summary>
    ''' Sum a Column
    ''' </summary>
    Public Function SumColumn(ByVal psColName As String, Optional ByVal pRow1 As Integer = -1, Optional ByVal pRow2 As Integer = -1)
        ' This overload declares no return type, so under Option Strict Off it returns Object
        ' holding the Decimal.
        Return SumColumn(Me.ColumnIndex(psColName), pRow1, pRow2)
    End Function
    ''' <summary>
    ''' Sum a Row
    ''' </summary>
    Public Function SumRow(ByVal pRow As Integer, Optional ByVal pCol1 As Integer = -1, Optional ByVal pCol2 As Integer = -1)
        ' The defaults skip fixed columns. Unlike SumColumn, the control's Aggregate Sum decides
        ' which cells count as numbers, and the result comes back as Object.
        If pCol1 = -1 Then pCol1 = _Grid.FixedCols
        If pCol2 = -1 Then pCol2 = LastCol
        Return _Grid.Aggregate(C1.Win.C1FlexGrid.AggregateEnum.Sum, pRow, pCol1, pRow, pCol2)
    End Function
    ''' <summary>
    ''' Tag of Grid
    ''' </summary>
    Public Property Tag() As Object
        Get
            Return _Grid.Tag
        End Get
        Set(ByVal value As Object)
            _Grid.Tag = value
        End Set
    End Property
    ''' <summary>
    ''' Get Row String ,data with "|" delimiter
    ''' </summary>
    Public Function GetRowString(ByVal piRow As Integer) As String
        ' A row outside the grid returns "". Otherwise the text of every column is returned, fixed
        ' columns included.
        If piRow < 0 OrElse piRow > _Grid.Rows - 1 Then Return ""
        Return _Grid.Cell(C1.Win.C1FlexGrid.Classic.CellPropertySettings.flexcpText, piRow, 0, piRow, _Grid.Cols - 1)
    End Function
    ''' <summary>
    ''' Add a row at last,data with "|" delimiter
    ''' </summary>
    Public Sub AddRow(ByVal psRowString As String)
        ' AddItem appends one row and fills it from the delimited string. The loaders call
        ' AddRow("") to get an empty row and then fill it cell by cell at LastRow.
        _Grid.AddItem(psRowString)
    End Sub
    ''' <summary>
    ''' Insert a Row ,data with "|" delimiter
    ''' </summary>
    Public Sub InsertRow(ByVal psRowString As String, Optional ByVal piRow As Integer = 0)
        ' The default piRow = 0 inserts at index 0, which is the header position when FixedRows is
        ' 1.
        _Grid.AddItem(psRowString, piRow)
    End Sub
    ''' <summary>
    ''' Remove a row
    ''' </summary>
    Public Sub RemoveRow(ByVal piRow As Integer)
        ' The lower bound is 0, so fixed rows can also be removed.
        If piRow < 0 OrElse piRow > _Grid.Rows - 1 Then Exit Sub
        _Grid.RemoveItem(piRow)
    End Sub
    ''' <summary>
    ''' Save Grid to CSV File
    ''' </summary>
    Public Function SaveToCSV(ByVal psFileName As String)
        ' This overload has no As clause, so its Boolean result comes back as Object. It uses
        ' Encoding.Default.
        Return SaveToCSV(psFileName, System.Text.Encoding.Default)
    End Function
    ''' <summary>
    ''' Save Grid to CSV File
    ''' </summary>
    Public Function SaveToCSV(ByVal psFileName As String, ByVal pEncoding As System.Text.Encoding) As Boolean
        ' In a single-line If, statements joined by ":" all belong to the Then branch, so the
        ' method returns False only when the name is empty.
        If psFileName = "" Then WriteLog("SaveToCSV:" & _T("檔案名稱是空值", "")) : Return False
        Try
            ' IncludeFixedCells writes the header rows too, so LoadGrid can read them back. Any
            ' exception is logged through WriteErr and reported as False.
            _Grid.SaveGrid(psFileName, C1.Win.C1FlexGrid.FileFormatEnum.TextComma, C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells, pEncoding)
            Return True
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.SaveToCSV")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Load CSV File to Grid
    ''' </summary>
    Public Function LoadGrid(ByVal psFileName As String) As Boolean
        Return LoadGrid(psFileName, System.Text.Encoding.Default)
    End Function
    ''' <summary>
    ''' Load CSV File to Grid
    ''' </summary>
    Public Function LoadGrid(ByVal psFileName As String, ByVal pEncoding As System.Text.Encoding) As Boolean
        ' The fixed counts are saved before the grid is cleared and reloaded, then put back after
        ' the load. Header rows written by SaveToCSV become fixed again. For example, with
        ' FixedRows = 1, a header plus 10 data lines gives Rows = 11 and FixedRows = 1.
        Dim liFixCol As Integer = _Grid.FixedCols
        Dim liFixRow As Integer = _Grid.FixedRows
        ' A missing file returns False with the grid untouched. If the load itself throws, the
        ' grid has already been emptied by the next line.
        If Not FileExists(psFileName) Then WriteLog("LoadGrid-" & _T("檔案不存在", "") & ":" & psFileName) : Return False
        Try
            _Grid.Rows = 0 : _Grid.Cols = 0
            _Grid.LoadGrid(psFileName, C1.Win.C1FlexGrid.FileFormatEnum.TextComma, C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells, pEncoding)
            _Grid.FixedRows = liFixRow : _Grid.FixedCols = liFixCol
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.LoadGrid")
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Appending "" gives a string form of the field value. Numeric ADO types are then passed
    ''' through ValFS. The two date Cases are empty, so date and timestamp values keep the string
    ''' from the concatenation, as do all types not listed.
    ''' </summary>
    Private Function GetValue(ByVal pField As ADODB.Field) As String
        Dim lsValue As String = pField.Value & ""
        Select Case pField.Type
            Case ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adUnsignedInt, ADODB.DataTypeEnum.adUnsignedSmallInt, ADODB.DataTypeEnum.adUnsignedTinyInt
                lsValue = ValFS(lsValue)
            Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate
            Case ADODB.DataTypeEnum.adFileTime, ADODB.DataTypeEnum.adDBTimeStamp
        End Select
        Return lsValue
    End Function
    ''' <summary>
    ''' Load a RecordSet row to Grid
    ''' </summary>
    Public Sub LoadRowByRecordSet(ByVal pRS As RMRST, Optional ByVal piRow As Integer = -1, Optional ByVal pbColName As Boolean = False)
        ' Loads only the current record and does not move the recordset. At EOF nothing happens
        ' and no row is added. With piRow = -1 an empty row is appended and filled. Values are
        ' copied without ValFS, unlike the ADODB overload.
        If pRS.EOF Then Exit Sub
        If piRow = -1 Then AddRow("") : piRow = LastRow
        Dim lsColName As String
        For liCol As Integer = 0 To pRS.FieldCount - 1
            If Not pbColName Then
                ' In positional mode, fields beyond the last column are skipped. In name mode, a
                ' field whose name matches no column is dropped by the Item setter.
                If liCol <= LastCol Then Item(piRow, liCol) = pRS.Item(liCol)
            Else
                lsColName = pRS.FieldName(liCol)
                Item(piRow, lsColName) = pRS.Item(liCol)
            End If
        Next liCol
    End Sub
    ''' <summary>
    ''' Load a RecordSet row to Grid
    ''' </summary>
    Public Sub LoadRowByRecordSet(ByVal pRS As FitsRS, Optional ByVal piRow As Integer = -1, Optional ByVal pbColName As Boolean = False)
        ' Hands the wrapped ADORecordset to another overload with the same row and mapping flags.
        LoadRowByRecordSet(pRS.ADORecordset, piRow, pbColName)
    End Sub
    ''' <summary>
    ''' Load a RecordSet row to Grid
    ''' </summary>
    Public Sub LoadRowByRecordSet(ByVal pRS As ADODB.Recordset, Optional ByVal piRow As Integer = -1, Optional ByVal pbColName As Boolean = False)
        ' Same flow as the overload above, but each value goes through GetValue, so numeric fields
        ' are normalized by ValFS.
        If pRS.EOF Then Exit Sub
        If piRow = -1 Then AddRow("") : piRow = LastRow
        Dim lsColName As String
        For liCol As Integer = 0 To pRS.Fields.Count - 1
            If Not pbColName Then
                If liCol <= LastCol Then Item(piRow, liCol) = GetValue(pRS.Fields(liCol))
            Else
                lsColName = pRS.Fields(liCol).Name
                Item(piRow, lsColName) = GetValue(pRS.Fields(liCol))
            End If
        Next liCol
    End Sub
    ''' <summary>
    ''' FillGrid from sql.
    ''' </summary>
    Public Sub LoadSQL(ByVal sql As String)
        ' Runs the query through FitsDB.goFC.Execute and loads the result with positional mapping,
        ' since pbColName defaults to False.
        Dim pRS As FitsRS
        pRS = FitsDB.goFC.Execute(sql, 0)
        LoadRecordSet(pRS)
    End Sub
    ''' <summary>
    ''' FillGrid from recordset.
    ''' </summary>
    Public Sub LoadRecordSet(ByVal pRS As FitsRS, Optional ByVal pbColName As Boolean = False)
        ' Delegates with the same mapping flag, so the FitsRS path behaves like the overload that
        ' receives ADORecordset.
        LoadRecordSet(pRS.ADORecordset, pbColName)
    End Sub
    ''' <summary>
    ''' Fill Grid from Recordset
    ''' </summary>
    Public Sub LoadRecordSet(ByVal pRS As IRecordSetBase, Optional ByVal pbColName As Boolean = False)
        ' Data rows are cut back to the header before the Nothing or EOF check, so an empty or
        ' missing recordset still clears the grid. Grid columns are never added: extra fields are
        ' dropped.
        Rows = FixedRows
        If pRS Is Nothing OrElse pRS.EOF Then Exit Sub
        If Not pbColName Then
            For liCol As Integer = 0 To pRS.FieldCount - 1
                If liCol <= LastCol Then
                    ' This code treats the default indexer pRS(liCol) as the field name. It
                    ' becomes the column Name here and is looked up with ColumnIndex in name mode,
                    ' while pRS.Item(liCol) supplies the value.
                    ColumnName(liCol) = pRS(liCol)
                End If
            Next liCol
        End If
        Do While Not pRS.EOF
            AddRow("")
            For liCol As Integer = 0 To pRS.FieldCount - 1
                ' In name mode, an unmatched field gives a negative index and is skipped. In
                ' positional mode, an index past LastCol is dropped by the Item setter.
                Dim liTgtCol As Integer = liCol
                If pbColName Then liTgtCol = Me.ColumnIndex(pRS(liCol))
                If liTgtCol < 0 Then Continue For
                ' Fields the recordset reports as FitsDataType.Numeric go through ValFS. All other
                ' values are stored as returned.
                If pRS.DataType(liCol) = FitsDataType.Numeric Then
                    Item(LastRow, liTgtCol) = ValFS(pRS.Item(liCol))
                Else
                    Item(LastRow, liTgtCol) = pRS.Item(liCol)
                End If
            Next liCol
            ' Reading starts at the recordset's current position and leaves it at EOF, so reusing
            ' the recordset needs repositioning first.
            pRS.MoveNext()
        Loop
    End Sub
    ''' <summary>
    ''' Fill Grid from Recordset
    ''' </summary>
    Public Sub LoadRecordSet(ByVal pRS As ADODB.Recordset, Optional ByVal pbColName As Boolean = False)
        ' Same flow as the IRecordSetBase overload, but names come from Fields(i).Name and values
        ' from GetValue. Name mode uses the Item(row, name) overload, so unmatched names are
        ' ignored.
        Rows = FixedRows
        If pRS Is Nothing OrElse pRS.EOF Then Exit Sub
        If Not pbColName Then
            For liCol As Integer = 0 To pRS.Fields.Count - 1
                If liCol <= LastCol Then
                    ColumnName(liCol) = pRS.Fields(liCol).Name
                End If
            Next liCol
        End If
        Do While Not pRS.EOF
            AddRow("")
            For liCol As Integer = 0 To pRS.Fields.Count - 1
                If Not pbColName Then
                    If liCol <= LastCol Then
                        Item(LastRow, liCol) = GetValue(pRS.Fields(liCol))
                    End If
                Else
                    Dim lsColName As String = pRS.Fields(liCol).Name
                    Item(LastRow, lsColName) = GetValue(pRS.Fields(liCol))
                End If
            Next liCol
            pRS.MoveNext()
        Loop
    End Sub

    ''' <summary>
    ''' 將Grid內容儲存到Excel
    ''' </summary>
    Public Function SaveToExcel(ByVal psFileName As String, Optional ByVal psSheetName As String = "") As Boolean
        ' An empty file name is logged and returns False. Without a sheet name the control's
        ' default sheet handling is used. IncludeFixedCells writes the header rows as well.
        If psFileName = "" Then WriteLog("SaveToExcel:" & _T("檔案名稱是空的", "")) : Return False
        Try
            If psSheetName = "" Then
                _Grid.SaveExcel(psFileName, C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells)
            Else
                _Grid.SaveExcel(psFileName, psSheetName, C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells)
            End If
            Return True
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.SaveToExcel")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 用Excel Load到Grid
    ''' </summary>
    Public Function LoadExcel(ByVal psFileName As String, Optional ByVal psSheetName As String = "") As Boolean
        If Not FileExists(psFileName) Then WriteLog("LoadExcel-" & _T("檔案不存在", "") & ":" & psFileName) : Return False
        Dim lsFS As String = FormatString
        Try
            ' The file is loaded into a temporary control first. The wrapped grid is then resized
            ' to match and receives cell values only, so column settings such as Name and
            ' alignment stay on the columns that remain.
            Dim lGrid As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
            If psSheetName = "" Then
                lGrid.LoadExcel(psFileName, C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells)
            Else
                lGrid.LoadExcel(psFileName, psSheetName, C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells)
            End If
            _Grid.Rows = lGrid.Rows
            _Grid.Cols = lGrid.Cols
            For liRow As Integer = 0 To lGrid.Rows - 1
                For liCol As Integer = 0 To lGrid.Cols - 1
                    _Grid.Item(liRow, liCol) = lGrid.Item(liRow, liCol)
                Next
            Next
            Return True
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.LoadExcel")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Get/Set Column Name
    ''' </summary>
    Public Property ColumnName(ByVal piCol As Integer) As String
        Get
            ' Out-of-range reads return "" and out-of-range writes are ignored. These Names are
            ' what FillToFD uses as keys.
            If piCol >= 0 AndAlso piCol <= _Grid.Cols - 1 Then
                Return _Grid.ColumnCollection.Item(piCol).Name
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If piCol >= 0 AndAlso piCol <= _Grid.Cols - 1 Then
                _Grid.ColumnCollection.Item(piCol).Name = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Grid ColumnName
    ''' </summary>
    Public Property ColNames() As String
        Get
            ' Returns every column Name joined by "|", in the same layout FormatString uses for
            ' captions.
            Dim lsCN As String = ""
            For liIdx As Integer = 0 To _Grid.Cols - 1
                If liIdx > 0 Then lsCN += "|"
                lsCN += _Grid.ColumnCollection(liIdx).Name
            Next
            Return lsCN
        End Get
        Set(ByVal value As String)
            ' The column count never changes here. Extra names are ignored, and missing ones leave
            ' later columns as they were. For example, "a|b|c" on a 2-column grid names only
            ' columns 0 and 1.
            Dim lsColumn() As String = value.Split(New Char() {"|"c})
            For liCol As Integer = 0 To lsColumn.Count - 1
                If liCol >= 0 AndAlso liCol <= LastCol Then _Grid.ColumnCollection.Item(liCol).Name = lsColumn(liCol)
            Next liCol
        End Set
    End Property
    ''' <summary>
    ''' ExtendLastCol
    ''' </summary>
    Public Property ExtendLastCol() As Boolean
        Get
            Return _Grid.ExtendLastCol
        End Get
        Set(ByVal value As Boolean)
            _Grid.ExtendLastCol = value
        End Set
    End Property
    ''' <summary>
    ''' SelectionMode
    ''' </summary>
    Public Property SelectionMode() As C1.Win.C1FlexGrid.Classic.SelModeSettings
        Get
            Return _Grid.SelectionMode
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.Classic.SelModeSettings)
            _Grid.SelectionMode = value
        End Set
    End Property
    ''' <summary>
    ''' Editable
    ''' </summary>
    Public Property Editable() As C1.Win.C1FlexGrid.Classic.EditableSettings
        Get
            Return _Grid.Editable
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.Classic.EditableSettings)
            _Grid.Editable = value
        End Set
    End Property
    ''' <summary>
    ''' ExplorerBar
    ''' </summary>
    Public Property ExplorerBar() As C1.Win.C1FlexGrid.Classic.ExplorerBarSettings
        Get
            Return _Grid.ExplorerBar
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.Classic.ExplorerBarSettings)
            _Grid.ExplorerBar = value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Column Hidden
    ''' </summary>
    Public Property ColHidden(ByVal piCol As Integer) As Boolean
        Get
            ' An out-of-range column reads as not hidden, and writes to it are ignored.
            If piCol >= 0 AndAlso piCol <= LastCol Then
                Return _Grid.ColHidden(piCol)
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            If piCol >= 0 AndAlso piCol <= LastCol Then
                _Grid.ColHidden(piCol) = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Column Hidden
    ''' </summary>
    Public Property ColHidden(ByVal psColName As String) As Boolean
        Get
            Return ColHidden(Me.ColumnIndex(psColName))
        End Get
        Set(ByVal value As Boolean)
            ColHidden(Me.ColumnIndex(psColName)) = value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Row Hidden
    ''' </summary>
    Public Property RowHidden(ByVal piRow As Integer) As Boolean
        Get
            ' Only data rows are accepted, so header rows cannot be hidden this way. With
            ' FixedRows = 1, setting RowHidden(0) = True does nothing and reading it returns
            ' False.
            If piRow >= _Grid.FixedRows AndAlso piRow < _Grid.Rows Then
                Return _Grid.RowHidden(piRow)
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            If piRow >= _Grid.FixedRows AndAlso piRow < _Grid.Rows Then
                _Grid.RowHidden(piRow) = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Get/Set ColData(String)
    ''' </summary>
    Public Property ColData(ByVal piCol As Integer) As String
        Get
            If piCol >= 0 AndAlso piCol <= LastCol Then
                ' Appending "" turns a Nothing ColData into "", so callers always get a String.
                Return _Grid.ColData(piCol) & ""
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            If piCol >= 0 AndAlso piCol <= LastCol Then
                _Grid.ColData(piCol) = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Get/Set ColData(String)
    ''' </summary>
    Public Property ColData(ByVal psColName As String) As String
        Get
            Return ColData(Me.ColumnIndex(psColName))
        End Get
        Set(ByVal value As String)
            ColData(Me.ColumnIndex(psColName)) = value
        End Set
    End Property
    ''' <summary>
    ''' GetSet RowData(Object)
    ''' </summary>
    Public Property RowData(ByVal piRow As Integer) As Object
        Get
            ' An out-of-range row returns "" instead of Nothing, so an Is Nothing test does not
            ' detect that case.
            If piRow >= 0 AndAlso piRow <= LastRow Then
                Return _Grid.RowData(piRow)
            End If
            Return ""
        End Get
        Set(ByVal value As Object)
            If piRow >= 0 AndAlso piRow <= LastRow Then
                _Grid.RowData(piRow) = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Row Height
    ''' </summary>
    Public Property RowHeight(ByVal piRow As Integer) As Integer
        Get
            ' An out-of-range row reads as height 0, and writes to it are ignored.
            If piRow < 0 OrElse piRow > LastRow Then Return 0
            Return _Grid.RowHeight(piRow)
        End Get
        Set(ByVal value As Integer)
            If piRow < 0 OrElse piRow > LastRow Then Exit Property
            _Grid.RowHeight(piRow) = value
        End Set
    End Property
    ''' <summary>
    ''' Is Row Selected
    ''' </summary>
    Public ReadOnly Property IsSelectedRow(ByVal piRow As Integer) As Boolean
        Get
            ' In ListBox mode the control tracks each row. In Free and ByRow modes only the
            ' current Row counts. Any other mode leaves the Select without a Return, so the
            ' property gives Boolean's default, False.
            If piRow < 0 OrElse piRow > LastRow Then Return False
            Select Case SelectionMode
                Case C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionListBox
                    Return _Grid.IsSelected(piRow)
                Case C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionFree, C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
                    If piRow = Row Then Return True
                    Return False
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Find Row
    ''' </summary>
    Public Function FindRow(ByVal psItem As String, ByVal piRow As Integer, ByVal psColName As String) As Integer
        ' An unknown column name returns -1 without searching. The index overload passes
        ' everything to the control unchecked.
        Dim liCol As Integer = Me.ColumnIndex(psColName)
        If liCol < 0 Then Return -1
        Return _Grid.FindRow(psItem, piRow, liCol)
    End Function
    ''' <summary>
    ''' Find Row
    ''' </summary>
    Public Function FindRow(ByVal psItem As String, ByVal piRow As Integer, ByVal piCol As Integer) As Integer
        Return _Grid.FindRow(psItem, piRow, piCol)
    End Function
    ''' <summary>
    ''' OutlineBar
    ''' </summary>
    Public Property OutlineBar() As C1.Win.C1FlexGrid.Classic.OutlineBarSettings
        Get
            Return _Grid.OutlineBar
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.Classic.OutlineBarSettings)
            _Grid.OutlineBar = value
        End Set
    End Property
    ''' <summary>
    ''' MergeCells(MergeSetting)
    ''' </summary>
    Public Property MergeCells() As C1.Win.C1FlexGrid.Classic.MergeSettings
        Get
            Return _Grid.MergeCells
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.Classic.MergeSettings)
            _Grid.MergeCells = value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set IsSubTotal(ByVal piRow As Integer) 
    ''' </summary>
    Public Property IsSubtotal(ByVal piRow) As Boolean
        Get
            ' piRow has no declared type, so under Option Strict Off it is Object and these
            ' comparisons are late-bound.
            If piRow < 0 OrElse piRow > LastRow Then Return False
            Return _Grid.IsSubtotal(piRow)
        End Get
        Set(ByVal value As Boolean)
            If piRow < 0 OrElse piRow > LastRow Then Exit Property
            _Grid.IsSubtotal(piRow) = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only: assigning a value calls the control's Outline method with that level, and
    ''' nothing is stored to read back.
    ''' </summary>
    Public WriteOnly Property Outline() As Integer
        Set(ByVal value As Integer)
            _Grid.Outline(value)
        End Set
    End Property
    ''' <summary>
    ''' Get/Set IsCollapsed(ByVal piRow As Integer) 
    ''' </summary>
    Public Property IsCollapsed(ByVal piRow As Integer) As Boolean
        Get
            ' Unlike IsSubtotal, this has no range check, so any index goes straight to the
            ' control.
            Return _Grid.IsCollapsed(piRow)
        End Get
        Set(ByVal value As Boolean)
            _Grid.IsCollapsed(piRow) = value
        End Set
    End Property
    ''' <summary>
    ''' The Column Of Outline(Default:0)
    ''' </summary>
    Public Property OutlineCol() As Integer
        Get
            Return _Grid.OutlineCol
        End Get
        Set(ByVal value As Integer)
            _Grid.OutlineCol = value
        End Set
    End Property
    ''' <summary>
    ''' Editing TextString
    ''' </summary>
    Public Property EditText() As String
        Get
            Return _Grid.EditText
        End Get
        Set(ByVal value As String)
            _Grid.EditText = value
        End Set
    End Property
    ''' <summary>
    ''' The First visible row.
    ''' </summary>
    Public Property TopRow() As Integer
        Get
            Return _Grid.TopRow
        End Get
        Set(ByVal value As Integer)
            _Grid.TopRow = value
        End Set
    End Property
    ''' <summary>
    ''' Remove a Column
    ''' </summary>
    Public Sub RemoveCol(ByVal piCol As Integer)
        ' Removes the column and shifts later column indexes down by one, so cached indexes from
        ' ColumnIndex need refreshing.
        If piCol < 0 OrElse piCol > LastCol Then Exit Sub
        _Grid.ColumnCollection.Remove(piCol)
    End Sub
    ''' <summary>
    ''' Count of selected rows.
    ''' </summary>
    Public ReadOnly Property SelectedRows() As Integer
        Get
            Return _Grid.SelectedRows
        End Get
    End Property
    ''' <summary>
    ''' The control's result is converted to Integer under Option Strict Off, so True comes back as
    ''' -1 and False as 0.
    ''' </summary>
    Public ReadOnly Property IsSelected(ByVal piRow As Integer) As Integer
        Get
            Return _Grid.IsSelected(piRow)
        End Get
    End Property
    ''' <summary>
    ''' Load record set to FitsGrid
    ''' </summary>
    ''' <param name="pRS">record set</param>
    Public Sub LoadFG(ByRef pRS As IRecordSetBase)
        ' Rebuilds the layout from the recordset: one column per field, one fixed header row, no
        ' fixed columns. Rows = 1 drops all earlier data. Names come from pRS(i) and values from
        ' pRS.Item(i), stored without ValFS.
        If pRS Is Nothing Then Exit Sub
        If _Grid Is Nothing Then Exit Sub
        With pRS
            Cols = pRS.FieldCount
            Rows = 1
            FixedCols = 0
            FixedRows = 1
            For liIdx As Integer = 0 To pRS.FieldCount - 1
                ColumnName(liIdx) = pRS(liIdx)
            Next liIdx
            Do While Not pRS.EOF
                AddRow("")
                For i As Integer = 0 To pRS.FieldCount - 1
                    Item(LastRow, i) = pRS.Item(i)
                Next
                pRS.MoveNext()
            Loop
        End With
    End Sub
    ''' <summary>
    ''' load grid from sql string
    ''' </summary>
    Public Sub LoadFG(ByVal psSQL As String)
        ' Same rebuild as the IRecordSetBase overload. On FitsRS, names come from FieldName and
        ' values from the default indexer pRS(i).
        Dim pRS As FitsRS = FitsDB.goFC.Execute(psSQL, 0)
        If pRS Is Nothing Then Exit Sub
        If _Grid Is Nothing Then Exit Sub
        With pRS
            Cols = pRS.FieldCount
            Rows = 1
            FixedCols = 0
            FixedRows = 1
            For liIdx As Integer = 0 To pRS.FieldCount - 1
                ColumnName(liIdx) = pRS.FieldName(liIdx)
            Next liIdx
            Do While Not pRS.EOF
                AddRow("")
                For i As Integer = 0 To pRS.FieldCount - 1
                    Item(LastRow, i) = pRS(i)
                Next
                pRS.MoveNext()
            Loop
        End With
    End Sub
    ''' <summary>
    ''' Get Fits Data From Grid
    ''' </summary>
    Public Sub FillToFD(ByRef pData As FitsData, ByVal piRow As Integer)
        ' pData is cleared first. Each column's lowercased Name becomes a key holding that cell's
        ' text. For a row outside the grid, Item returns "", so every key gets "".
        pData.Clear()
        Dim lsColName As String
        Dim lsValue As String
        For liCol As Integer = 0 To LastCol
            lsColName = ColumnName(liCol)
            lsValue = Item(piRow, liCol)
            pData.Item(lsColName.ToLower) = lsValue
        Next liCol
    End Sub

    ''' <summary>
    ''' The begin defaults to FixedRows and the end to the last row. Only values above 0 override
    ''' these, so 0 cannot be chosen. If the end is not past the begin nothing is selected, so a
    ''' single row cannot be selected. For example, with FixedRows = 1 and Rows = 10,
    ''' SelectColumn(2) selects rows 1 to 9 of column 2.
    ''' </summary>
    Public Sub SelectColumn(ByVal piCol As Integer, Optional ByVal piRowB As Integer = -1, Optional ByVal piRowE As Integer = -1)
        If piCol < 0 OrElse piCol > LastCol Then Return
        Dim liBR As Integer = _Grid.FixedRows
        If piRowB > 0 Then liBR = piRowB
        Dim liER As Integer = _Grid.Rows - 1
        If piRowE > 0 Then liER = piRowE
        If liER <= liBR Then Return
        _Grid.Select(liBR, piCol, liER, piCol)
    End Sub
    ''' <summary>
    ''' Write-only: assigning a setting has the control sort with it, and no value is kept here.
    ''' </summary>
    Public WriteOnly Property Sort As C1.Win.C1FlexGrid.Classic.SortSettings
        Set(ByVal value As C1.Win.C1FlexGrid.Classic.SortSettings)
            _Grid.Sort = value
        End Set
    End Property
    ''' <summary>
    ''' -1 signals an out-of-range row on read. Writes to such rows are ignored.
    ''' </summary>
    Public Property RowOutlineLevel(ByVal piRow As Integer) As Integer
        Set(ByVal value As Integer)
            If piRow < 0 OrElse piRow > LastRow Then Exit Property
            _Grid.RowOutlineLevel(piRow) = value
        End Set
        Get
            If piRow < 0 OrElse piRow > LastRow Then Return -1
            Return _Grid.RowOutlineLevel(piRow)
        End Get
    End Property
    Public Property GridLines() As C1.Win.C1FlexGrid.Classic.GridStyleSettings
        Get
            Return _Grid.GridLines
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.Classic.GridStyleSettings)
            _Grid.GridLines = value
        End Set
    End Property

    Public Property HighLight() As C1.Win.C1FlexGrid.HighLightEnum
        Get
            Return _Grid.HighLight
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.HighLightEnum)
            _Grid.HighLight = value
        End Set
    End Property
#Region "Multi Select Grid"
    ''' <summary>
    ''' Keys are the row indexes picked in multi-select mode, and the "S" value is only a marker.
    ''' The keys are positions, so inserting, removing or sorting rows afterwards leaves them
    ''' pointing at whatever rows now sit at those indexes.
    ''' </summary>
    Private selectedRowDict As New System.Collections.Generic.Dictionary(Of Integer, String)

    ''' <summary>
    ''' Attached only while MultiSelectMode is on. A click on a header or missing row does nothing.
    ''' Otherwise the row is toggled: a picked row is removed, Row is set to -1 and its color is
    ''' reset, while a new row is added and painted SelectedColor. Fixed columns are not painted.
    ''' </summary>
    Private Sub Grid_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim liRow As Integer
        liRow = _Grid.Row
        If liRow < _Grid.FixedRows OrElse liRow > LastRow Then Exit Sub
        If selectedRowDict.ContainsKey(liRow) Then
            _Grid.Row = -1
            selectedRowDict.Remove(liRow)
            Call SetRowBackColor(liRow, _Grid.BackColor)
        Else
            selectedRowDict.Add(liRow, "S")
            Call SetRowBackColor(liRow, SelectedColor)
        End If
    End Sub
    Public ReadOnly Property MultiSelectedRows() As Integer
        Get
            Return selectedRowDict.Keys.Count
        End Get
    End Property
    ''' <summary>
    ''' Builds a new list on each call, so changing it does not affect the selection.
    ''' </summary>
    Public ReadOnly Property MultiSelectedList() As List(Of Integer)
        Get
            Dim llRows As New List(Of Integer)
            For Each ly As Integer In selectedRowDict.Keys
                llRows.Add(ly)
            Next
            Return llRows
        End Get
    End Property
    ''' <summary>
    ''' Read at click time only, so changing it does not repaint rows already picked.
    ''' </summary>
    Public Property SelectedColor() As System.Drawing.Color = System.Drawing.Color.Yellow
    ''' <summary>
    ''' Every assignment clears the selection and sets Row to -1, even when the value is unchanged.
    ''' </summary>
    Public Property MultiSelectMode() As Boolean
        Get
            Return mMutliSelectMode
        End Get
        Set(ByVal value As Boolean)
            Dim lbWasOn As Boolean = mMutliSelectMode
            mMutliSelectMode = value
            _Grid.Row = -1 : selectedRowDict.Clear()
            ' Comparing with lbWasOn keeps a repeated True from adding the Click handler twice,
            ' which would toggle each row twice per click and cancel out. It also keeps the saved
            ' settings from being overwritten with the forced ones. Turning the mode on forces
            ' by-row, non-editable use with no explorer bar and no highlight. Turning it off
            ' restores the saved settings and removes the handler.
            If value AndAlso Not lbWasOn Then
                mExplorerBar = _Grid.ExplorerBar
                mSelectionMode = _Grid.SelectionMode
                mEditable = _Grid.Editable
                mHighLight = _Grid.HighLight
                _Grid.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.flexExNone
                _Grid.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
                _Grid.Editable = C1.Win.C1FlexGrid.Classic.EditableSettings.flexEDNone
                _Grid.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
                AddHandler _Grid.Click, AddressOf Me.Grid_Click
            ElseIf Not value AndAlso lbWasOn Then
                _Grid.ExplorerBar = mExplorerBar
                _Grid.SelectionMode = mSelectionMode
                _Grid.Editable = mEditable
                _Grid.HighLight = mHighLight
                RemoveHandler _Grid.Click, AddressOf Me.Grid_Click
            End If
            ' Every data row is repainted with the grid BackColor on each assignment, which also
            ' clears row colors set earlier through SetRowBackColor.
            For liIdx As Integer = _Grid.FixedRows To LastRow
                Call SetRowBackColor(liIdx, _Grid.BackColor)
            Next liIdx
        End Set
    End Property
    ''' <summary>
    ''' The m-prefixed fields hold the settings saved when the mode was turned on. They are only
    ''' meaningful while the mode is on, and they are restored when it is turned off.
    ''' </summary>
    Private mMutliSelectMode As Boolean = False
    Private mExplorerBar As C1.Win.C1FlexGrid.Classic.ExplorerBarSettings
    Private mSelectionMode As C1.Win.C1FlexGrid.Classic.SelModeSettings
    Private mEditable As C1.Win.C1FlexGrid.Classic.EditableSettings
    Private mHighLight As C1.Win.C1FlexGrid.HighLightEnum

#End Region

End Class
