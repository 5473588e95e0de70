' Wraps an ADO Recordset so callers read each field of the current record as formatted text by
' index or by case-insensitive name, step through records, and export rows as separated text. The
' constructor builds a lowercased name-to-index map that IndexOf uses, and the string Item
' resolves through that map into the integer Item. The integer Item formats values by the category
' GetFieldType gives them. WriteToFile writes a header, then calls WriteToLine and MoveNext in
' turn from the current record until EOF. Option Compare Text makes every string comparison here,
' such as the "rno" and empty checks, ignore case.
Option Compare Text
Imports System.IO
Imports System.Text.Encoding
Imports ADODB

Public Class FitsRS
    Implements IRecordSetBase


    Private _recordSet As ADODB.Recordset = Nothing
    ''' <summary>
    ''' Maps each field name, lowercased, to its ordinal; it is built once in the constructor, so
    ''' IndexOf reflects the fields present at construction.
    ''' </summary>
    Private _dict As New Dictionary(Of String, Integer)
    Private _tableName As String = ""
    ''' <summary>
    ''' Set only through the constructor; when False, MoveLast, MoveFirst and MovePrevious throw
    ''' instead of moving.
    ''' </summary>
    Private mbClient As Boolean = False

    Public Sub New(pRS As ADODB.Recordset, Optional psTableName As String = "", Optional pbClient As Boolean = False)
        _recordSet = pRS
        _dict.Clear()
        _tableName = psTableName
        mbClient = pbClient

        ' With no recordset the map stays empty, so every name lookup later yields -1.
        If Me.IsNull Then Return
        ' Two field names that differ only in case lower to the same key, and Dictionary.Add then
        ' throws, so construction fails on such a recordset.
        For i As Integer = 0 To pRS.Fields.Count - 1
            _dict.Add(_recordSet.Fields.Item(i).Name.ToLower, i)
        Next
    End Sub

    ReadOnly Property FieldName(ByVal piIndex As Integer) As String
        Get
            If Me.IsNull Then Return ""
            ' -1 is what IndexOf returns for an unknown name, so a failed lookup lands here, is
            ' logged and yields empty text.
            If piIndex = -1 OrElse piIndex > _recordSet.Fields.Count - 1 Then
                WriteLog(_T("索引值超出範圍:", "") & piIndex)
                Return ""
            Else
                Return _recordSet.Fields.Item(piIndex).Name
            End If
        End Get
    End Property

    Public ReadOnly Property FieldCount As Integer Implements IRecordSetBase.FieldCount
        Get
            If Me.IsNull Then Return 0
            Return _recordSet.Fields.Count
        End Get
    End Property

    Default ReadOnly Property Item(ByVal piIndex As Integer) As String Implements IRecordSetBase.Item
        Get
            If Me.IsNull Then Return ""
            If piIndex = -1 OrElse piIndex > _recordSet.Fields.Count - 1 Then
                WriteLog(_T("索引值超出範圍:", "") & piIndex)
                Return ""
            Else
                ' Concatenating with an empty string turns the field value into text before any
                ' formatting.
                Dim ls As String = _recordSet.Fields.Item(piIndex).Value & ""

                If Me.DataType(piIndex) = FitsDataType.DateTime Then
                    ' Values longer than 10 characters keep their time part, values of 8 to 10
                    ' characters get the calendar date only unless the column holds times, and
                    ' anything shorter is returned unchanged.
                    If ls.Length > 10 Then
                        ls = FormatFS(CVDate(ls), gCalendar & " HH:mm:ss")
                    ElseIf ls.Length >= 8 AndAlso _recordSet.Fields(piIndex).Type <> ADODB.DataTypeEnum.adDBTime Then
                        ls = FormatFS(CVDate(ls), gCalendar)
                    End If
                End If

                If Me.DataType(piIndex) = FitsDataType.Numeric Then
                    ' Zero becomes "0", and when ValFS of the text equals Int of it the text is
                    ' cut to its whole part, so "12.000" becomes "12" while "12.5" is kept as it
                    ' is.
                    If ValFS(ls) = 0 Then
                        ls = "0"
                    ElseIf ValFS(ls) = Int(ls) Then
                        ls = Int(ls) & ""
                    End If
                End If
                Return ls
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sorts the ADO type of a column into the four categories that drive formatting in Item and
    ''' quoting in WriteToLine; any type not listed, such as boolean or binary, is Unknown and
    ''' passes through both unformatted and unquoted.
    ''' </summary>
    Private Function GetFieldType(piIndex As Integer) As FitsDataType
        '決定欄位型態
        Select Case _recordSet.Fields(piIndex).Type
            '傳回日曆類型  adDate 7	                               
            '傳回日期時間型態 adDBTimeStamp 135                                         
            '指出欄位資料型態為日期時間-標準時間格式型態 	adDBDate 133 	
            '指出欄位資料型態為日期時間-時間型態 	adDBTime 134
            Case ADODB.DataTypeEnum.adDate, 135, 134, 133, ADODB.DataTypeEnum.adFileTime
                Return FitsDataType.DateTime

            '浮點數據型態 adDouble 5
            '32 位元整數型態 adInteger 3
            '長整數型態 adBigInt 20
            '支援更大範圍數值的資料型態。Decimal 14 
            '雙精度型態 adDouble 5 
            '在應用於指出欄位資料的精度之前 精度是適用於一個精密計算的數值的舍入位數。adNumeric 131
            '在應用於指出欄位資料的精度之前 精度是適用於一個精密計算的數值的舍入位數，尺度會指出有效小數點後數值的位數。Decimal 14 
            '單精度型態 adSingle 4 
            '無號長整數型態 adUnsignedBigInt 21
            '無號 1 位元組整數型態 adUnsignedTinyInt  17
            '無號 2 位元組整數型態  adUnsignedSmallInt 18
            '無號 4 位元組整數型態  adUnsignedInt 19
            '1 位元組無號整數型態  adUnsignedTinyInt 17
            '1 位元組的有號整數型態 adTinyInt 16
            '2 位元組有號整數型態 adSmallInt 2
            Case ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adInteger,
                ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adDouble,
                ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adUnsignedBigInt, ADODB.DataTypeEnum.adUnsignedInt, ADODB.DataTypeEnum.adUnsignedSmallInt, ADODB.DataTypeEnum.adUnsignedTinyInt,
                ADODB.DataTypeEnum.adVarNumeric

                Return FitsDataType.Numeric

            '定長字串資料型態 adChar 129
            '定長的 Unicode 字串資料型態 adWChar 130
            Case ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adVarChar
                Return FitsDataType.Text

            Case Else
                Return FitsDataType.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Only the missing-recordset case is guarded; the index goes straight to the Fields
    ''' collection.
    ''' </summary>
    ReadOnly Property DataType(ByVal piIndex As Integer) As FitsDataType Implements IRecordSetBase.DataType
        Get
            If Me.IsNull Then Return FitsDataType.Unknown

            Return GetFieldType(piIndex)
        End Get
    End Property

    ''' <summary>
    ''' The lookup lowercases the name the same way the constructor did, so "CustNo" and "custno"
    ''' find the same column; blank names return -1 without a lookup.
    ''' </summary>
    ReadOnly Property IndexOf(ByVal psFieldName As String) As Integer Implements IRecordSetBase.IndexOf
        Get
            If Me.IsNull Then Return -1
            If psFieldName.Trim = "" Then Return -1
            If _dict.ContainsKey(psFieldName.ToLower) = False Then Return -1
            Return _dict.Item(psFieldName.ToLower)
        End Get
    End Property
    ''' <summary>
    ''' Resolves the name to an index and reuses the integer Item, so an unknown name logs an
    ''' out-of-range -1 and returns empty text.
    ''' </summary>
    Default ReadOnly Property Item(ByVal psFieldName As String) As String Implements IRecordSetBase.Item
        Get
            Dim li As Integer = Me.IndexOf(psFieldName)
            Return Me.Item(li)
        End Get
    End Property

    ''' <summary>
    ''' The field's text by name, as Item.
    ''' </summary>
    ReadOnly Property Value(ByVal psFieldName As String) As String
        Get
            Return Item(psFieldName)
        End Get
    End Property

    Public ReadOnly Property IsNull As Boolean Implements IRecordSetBase.IsNull
        Get
            ' Each check against a missing recordset writes a log entry, so every property read on
            ' such an instance adds one.
            If _recordSet Is Nothing Then WriteLog(_T("底層物件ADO.Recordset不存在", "")) : Return True

            Return False
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean Implements IRecordSetBase.EOF
        Get
            If Me.IsNull Then Return True
            Return _recordSet.EOF
        End Get
    End Property

    Public ReadOnly Property BOF As Boolean
        Get
            If Me.IsNull Then Return True
            Return _recordSet.BOF
        End Get
    End Property

    ''' <summary>
    ''' Moves without checking mbClient; the result is True while a current record still exists
    ''' after the move.
    ''' </summary>
    Public Function MoveNext() As Boolean Implements IRecordSetBase.MoveNext
        If _recordSet IsNot Nothing Then
            _recordSet.MoveNext()
            Return _recordSet.EOF = False
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Backward and absolute moves are allowed only for instances built with pbClient True; others
    ''' throw here before ADO is touched.
    ''' </summary>
    Public Function MoveLast() As Boolean Implements IRecordSetBase.MoveLast
        If _recordSet IsNot Nothing Then
            If mbClient = False Then
                Throw New Exception(_T("此RecordSet不支援MoveLast功能", ""))
            End If
            _recordSet.MoveLast()
            Return _recordSet.EOF = False
        Else
            Return False
        End If
    End Function

    Public Function MoveFirst() As Boolean Implements IRecordSetBase.MoveFirst
        If _recordSet IsNot Nothing Then
            If mbClient = False Then
                Throw New Exception(_T("此RecordSet不支援MoveFirst功能", ""))
            End If
            _recordSet.MoveFirst()
            Return _recordSet.BOF = False
        Else
            Return False
        End If
    End Function

    Public Function MovePrevious() As Boolean Implements IRecordSetBase.MovePrevious
        If _recordSet IsNot Nothing Then
            If mbClient = False Then
                Throw New Exception(_T("此RecordSet不支援MovePrevious功能", ""))
            End If
            _recordSet.MovePrevious()
            Return _recordSet.BOF = False
        Else
            Return False
        End If
    End Function


    Public Function WriteToFile(psFileName As String, Optional psTableName As String = "", Optional pbAppend As Boolean = False, Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile

        ' Delegates to the encoding overload with the system default encoding.
        Return WriteToFile(psFileName, System.Text.Encoding.Default, psTableName, pbAppend, pbQuot, psSeparator)

    End Function

    ''' <summary>
    ''' Formats only the current record and leaves the cursor where it is; WriteToFile advances it
    ''' after each call.
    ''' </summary>
    Public Function WriteToLine(Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As String Implements IRecordSetBase.WriteToLine
        If _recordSet Is Nothing OrElse _recordSet.EOF Then Return ""

        Dim result As String = ""

        Dim sValue As String = ""

        For li As Integer = 0 To Me.FieldCount - 1

            Dim lgDataType As FitsDataType = Me.DataType(li)
            sValue = Me.Item(li)

            ' The "rno" column is skipped here and in the WriteToFile header alike, so data
            ' columns stay aligned with header names.
            If Me.FieldName(li).ToLower = "rno" Then Continue For

            Select Case lgDataType
                Case FitsDataType.DateTime
                    ' An empty date is written as the bare word NULL, never quoted, whatever
                    ' pbQuot says.
                    If sValue = "" Then
                        sValue = "NULL"
                    Else
                        If sValue.Length > 10 Then
                            sValue = FormatFS(CVDate(sValue), gCalendar & " HH:mm:ss")
                        Else
                            sValue = FormatFS(CVDate(sValue), gCalendar)
                        End If

                        If pbQuot Then sValue = QuotStr(sValue, False)
                    End If

                Case FitsDataType.Numeric
                    ' Numbers pass through ValFS and are never quoted; Unknown types get no case
                    ' and are written as Item returned them.
                    sValue = ValFS(sValue)
                Case FitsDataType.Text
                    If pbQuot Then sValue = QuotStr(sValue, False)
            End Select

            result &= psSeparator & sValue

        Next
        ' Every field was prefixed with the separator, so dropping its length from the front
        ' removes only the first; for fields a and b with "," the text ",a,b" becomes "a,b".
        result = Mid(result, psSeparator.Length + 1)
        Return result

    End Function

    ''' <summary>
    ''' Comma-separated output with quoting on, through the default-encoding overload.
    ''' </summary>
    Public Function WriteToCSV(psFileName As String, Optional psTableName As String = "", Optional pbAppend As Boolean = False) As Boolean Implements IRecordSetBase.WriteToCSV
        Return Me.WriteToFile(psFileName, psTableName, pbAppend, True, ",")
    End Function

    ''' <summary>
    ''' Returns the same recordset object this wrapper holds, so moving or closing it through this
    ''' property changes what the wrapper reads.
    ''' </summary>
    Public ReadOnly Property ADORecordset As Recordset
        Get
            Return _recordSet
        End Get
    End Property

    Public Sub Close()
        Try
            ' Any error from closing is discarded, so Close can be called on an already closed
            ' recordset without throwing.
            If _recordSet IsNot Nothing Then _recordSet.Close()
        Catch ex As Exception

        End Try
    End Sub

    Public Function WriteToFile(psFileName As String, pEncoding As System.Text.Encoding, Optional psTableName As String = "", Optional pbAppend As Boolean = False, Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile

        If Me.IsNull Then Return False

        ' Without append an existing file is removed first; if that fails the method logs it and
        ' returns False before opening a writer.
        If pbAppend = False AndAlso FileExists(psFileName) Then
            Try
                My.Computer.FileSystem.DeleteFile(psFileName)
            Catch ex As Exception
                WriteLog(_T("刪除檔案失敗:", "") & psFileName)
                Return False
            End Try
        End If

        Dim lSW As StreamWriter = Nothing
        Dim lbOK As Boolean = True
        Try
            Dim lEncoding As System.Text.Encoding = pEncoding
            If lEncoding Is Nothing Then lEncoding = System.Text.Encoding.Default

            lSW = New StreamWriter(psFileName, pbAppend, lEncoding)

            Dim liIdx As Integer = -1

            Dim lsLine As String = ""

            ' An optional marker line naming the table goes before the header when a table name is
            ' given.
            If psTableName.Trim <> "" Then
                lsLine = "TABLECSV_" & psTableName
                lSW.WriteLine(lsLine)
            End If

            lsLine = ""
            For li As Integer = 0 To Me.FieldCount - 1

                Dim lsFieldName As String = Me.FieldName(li)
                If lsFieldName.ToLower = "rno" Then Continue For
                lsLine &= psSeparator & lsFieldName
            Next
            ' Header names are joined with the same separator, unquoted, and the leading separator
            ' is dropped as in WriteToLine.
            lsLine = Mid(lsLine, psSeparator.Length + 1)
            lSW.WriteLine(lsLine)

            ' Export starts at the current record, not the first, and leaves the cursor at EOF
            ' when it finishes.
            While Me.EOF = False
                lsLine = Me.WriteToLine(pbQuot, psSeparator)

                lSW.WriteLine(lsLine)
                Me.MoveNext()
            End While

        Catch ex As Exception
            ' On any error the lines written so far stay in the file and the method returns False.
            ErrorProc("FitsRS.WriteToFile")
            lbOK = False
        End Try


        ' The writer is closed after the Try whether or not writing succeeded, so the file handle
        ' is released in both cases.
        If lSW IsNot Nothing Then lSW.Close()

        Return lbOK
    End Function

End Class
