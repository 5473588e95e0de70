' Holds one database row as a map from lowercased column names to string values, next to a map
' from column names to column types, and turns that row into INSERT or UPDATE statements for ADO,
' FitsConnection or RMDB connections. Values come in through GetData, which reads a recordset's
' current row and reformats dates, through the Item setter or the named properties, or through
' GetDataByRM. The type map is read from an empty query by the first AddNew, Update,
' CreateInsertSQL or schema-loading constructor, and then reused. Each statement builder walks the
' type map rather than the data and renders each value by its column type. Save inserts while RNo
' is 0 and updates otherwise, and AddNew stores the new rno read back afterwards so a later Save
' updates that row. Option Compare Text makes the literal column comparisons such as "rno" and
' "filedate" case-insensitive.
Option Compare Text

Public Class FitsData
    Private _tableName As String = ""
    ''' <summary>
    ''' Keys are lowercased by Item, GetData and the schema readers, so lookups through Item ignore
    ''' the case of the caller's column name.
    ''' </summary>
    Private _data As New Dictionary(Of String, String) '--filed name -> field value
    ''' <summary>
    ''' Filled once per instance by the first GetSchema call that finds it empty, and then kept for
    ''' every later insert or update, even through another connection.
    ''' </summary>
    Private _schema As New Dictionary(Of String, FitsDataType) '--filed name -> field type

    ''' <summary>
    ''' Reads no schema here; setting RNo to 0 stores "0" under "rno" so Save takes the insert path.
    ''' </summary>
    Public Sub New(ByVal psTableName As String)
        _tableName = psTableName
        RNo = 0
    End Sub
    ''' <summary>
    ''' Reads the column types at once through the connection, then sets RNo to 0 so Save inserts.
    ''' </summary>
    Public Sub New(ByVal psTableName As String, ByRef pCnt As FitsConnection)
        _tableName = psTableName
        GetSchema(pCnt)
        RNo = 0
    End Sub
    Public Sub New(ByVal psTableName As String, ByRef pCnt As RMDB)
        _tableName = psTableName
        GetSchema(pCnt)
        RNo = 0
    End Sub

    ''' <summary>
    ''' Loads the current row but sets no RNo, so an rno column in that row decides whether Save
    ''' inserts or updates; the schema is read later by the first insert or update.
    ''' </summary>
    Public Sub New(ByVal psTableName As String, ByRef pRecordset As FitsRS)
        _tableName = psTableName
        GetData(pRecordset)
    End Sub

    Public Sub New(ByVal psTableName As String, ByRef pRecordset As ADODB.Recordset)
        _tableName = psTableName
        GetData(pRecordset)
    End Sub

    ''' <summary>
    ''' Copies the table name and the values, replacing all of the target's values, but not the
    ''' column types, so the target keeps whatever schema it already had.
    ''' </summary>
    Public Sub CopyItem(ByVal pTaget As FitsData)
        pTaget._tableName = _tableName
        pTaget._data.Clear()

        For Each sKey As String In _data.Keys
            pTaget._data.Add(sKey, _data(sKey))
        Next
    End Sub
    ''' <summary>
    ''' Length alone chooses the format: a value longer than 10 characters is reformatted with
    ''' gCalendar plus a time part, one of 8 to 10 characters with gCalendar only, and anything
    ''' shorter, including "", is returned unchanged.
    ''' </summary>
    Private Function FormatDate(ByVal psDate As String) As String
        Dim sRet As String = psDate
        If sRet.Length > 10 Then
            sRet = FormatFS(CVDate(sRet), gCalendar & " HH:mm:ss")
        Else
            If sRet.Length >= 8 Then
                sRet = FormatFS(CVDate(sRet), gCalendar)
            End If
        End If
        Return sRet
    End Function

    ''' <summary>
    ''' Builds the insert statement without running it and returns "" when there is no table name or
    ''' no connection.
    ''' </summary>
    Public Function CreateInsertSQL(ByRef pCnt As ADODB.Connection) As String
        ' On Error GoTo L1
        On Error GoTo L1
        Dim sRet As String = "", sFieldList As String = "", sKey As String, sData As String = "", sValues As String = ""
        Dim eFType As FitsDataType
        If _tableName = "" Then Return sRet
        If pCnt Is Nothing Then Return sRet

        GetSchema(pCnt)
        sFieldList = ""
        sValues = ""
        For Each sKey In _schema.Keys
            If sKey = "" Then Continue For
            ' upddate and rno are left out of the column list; any other column in the schema is
            ' written even when the row holds no value for it.
            If sKey = "upddate" OrElse sKey = "rno" Then Continue For

            sData = Item(sKey)
            eFType = DataType(sKey)
            Select Case eFType
                Case FitsDataType.DateTime
                    If sKey = "filedate" Then
                        ' filedate always gets the current time, whatever value the row holds.
                        sData = QuotDate(FormatFS(Now, gCalendar & " HH:mm:ss"))
                    Else
                        If sData = "" Then
                            sData = "NULL"
                        Else
                            sData = QuotDate(sData)
                        End If
                    End If
                Case FitsDataType.Numeric
                    ' Numeric values pass through ValFS and go in unquoted.
                    sData = ValFS(sData)
                Case FitsDataType.Text
                    sData = QuotStr(sData)
                Case Else
                    ' Columns of Unknown type, such as ADO types that GetFieldType does not map,
                    ' get no entry in either list.
                    Continue For
            End Select

            If sFieldList <> "" Then sFieldList &= ","
            If sValues <> "" Then sValues &= ","
            sFieldList &= sKey
            sValues &= sData
        Next

        ' Example: with schema {rno Numeric, name Text, filedate DateTime, photo Unknown} and data
        ' {name "A"}, the result is INSERT INTO the table ( name,filedate ) values
        ' (QuotStr("A"),QuotDate(now)).
        sRet = "INSERT INTO " & _tableName & " ( " & sFieldList & " ) values (" & sValues & ")"
L0:
        On Error Resume Next
        CreateInsertSQL = sRet
        ' Leaves before the handler label so a normal run never reaches ErrorProc.
        Exit Function
L1:
        ErrorProc("CreateInsertSQL")
        ' After ErrorProc reports the error, Resume Next carries on with the statement after the
        ' one that failed, so the function still reaches L0 and returns whatever sRet holds then.
        Resume Next
    End Function

    ''' <summary>
    ''' Unlike CreateInsertSQL this keeps upddate from the row; only rno is skipped.
    ''' </summary>
    Public Function AddNew(ByRef pCnt As ADODB.Connection) As Boolean
        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)
        Dim sSql As String, sFieldList As String = "", sKey As String, sData As String = "", sValues As String = ""
        Dim eFType As FitsDataType

        sFieldList = ""
        sValues = ""
        For Each sKey In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "rno" Then Continue For

            sData = Item(sKey)
            eFType = DataType(sKey)
            Select Case eFType
                Case FitsDataType.DateTime
                    If sKey = "filedate" Then
                        ' gGetDate is put into the statement as it is, without QuotDate.
                        sData = gGetDate
                    Else
                        If sData = "" Then
                            sData = "NULL"
                        Else
                            sData = QuotDate(sData)
                        End If
                    End If
                Case FitsDataType.Numeric
                    sData = ValFS(sData)
                Case FitsDataType.Text
                    sData = QuotStr(sData)
                Case Else
                    Continue For
            End Select

            If sFieldList <> "" Then sFieldList &= ","
            If sValues <> "" Then sValues &= ","
            sFieldList &= sKey
            sValues &= sData
        Next

        sSql = "INSERT INTO " & _tableName & " ( " & sFieldList & " ) values (" & sValues & ")"
        Try
            pCnt.Execute(sSql)
        Catch ex As Exception
            WriteErr(ex, sSql)
            Return False
        End Try

        Try
            Dim pRst As ADODB.Recordset, sRNo As String = ""
            ' Runs gGetNEWRNO on the same connection right after the insert and takes the first
            ' field of its first row as the new rno.
            pRst = pCnt.Execute(gGetNEWRNO)
            sRNo = pRst.Fields(0).Value & ""
            pRst.Close()

            RNo = Val(sRNo)
        Catch ex As Exception
            WriteErr(ex)
            ' A failed read-back still returns True, with RNo at -1; being non-zero, that sends a
            ' later Save down the Update path.
            RNo = -1
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Same as the ADO overload, but dates are quoted and the filedate value is produced by the
    ''' FitsConnection, and the new rno comes from its GetNewRNo.
    ''' </summary>
    Public Function AddNew(ByRef pCnt As FitsConnection) As Boolean
        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)

        Dim sSql As String, sFieldList As String = "", sKey As String, sData As String = "", sValues As String = ""
        Dim eFType As FitsDataType

        sFieldList = ""
        sValues = ""
        For Each sKey In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "rno" Then Continue For

            sData = Item(sKey)
            eFType = DataType(sKey)
            Select Case eFType
                Case FitsDataType.DateTime
                    If sKey = "filedate" Then
                        sData = pCnt.GetDateString
                    Else
                        If sData = "" Then
                            sData = "NULL"
                        Else
                            sData = pCnt.QuotDate(sData)
                        End If
                    End If
                Case FitsDataType.Numeric
                    sData = ValFS(sData)
                Case FitsDataType.Text
                    sData = QuotStr(sData)
                Case Else
                    Continue For
            End Select

            If sFieldList <> "" Then sFieldList &= ","
            If sValues <> "" Then sValues &= ","
            sFieldList &= sKey
            sValues &= sData
        Next

        sSql = "INSERT INTO " & _tableName & " ( " & sFieldList & " ) values (" & sValues & ")"

        ' Echoes every insert statement to the console before running it.
        Console.WriteLine(sSql)
        Try
            pCnt.Execute(sSql, 0)
        Catch ex As Exception
            WriteErr(ex, sSql)
            Return False
        End Try

        Try
            RNo = pCnt.GetNewRNo()
        Catch ex As Exception
            WriteErr(ex)
            RNo = -1
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Differs from AddNew only in having no filedate case: filedate is written from the row like
    ''' any other date, and "" becomes NULL.
    ''' </summary>
    Public Function AddNew_KA(ByRef pCnt As FitsConnection) As Boolean
        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)
        Dim sSql As String, sFieldList As String = "", sKey As String, sData As String = "", sValues As String = ""
        Dim eFType As FitsDataType

        sFieldList = ""
        sValues = ""
        For Each sKey In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "rno" Then Continue For

            sData = Item(sKey)
            eFType = DataType(sKey)
            Select Case eFType
                Case FitsDataType.DateTime
                    If sData = "" Then
                        sData = "NULL"
                    Else
                        sData = pCnt.QuotDate(sData)
                    End If
                Case FitsDataType.Numeric
                    sData = ValFS(sData)
                Case FitsDataType.Text
                    sData = QuotStr(sData)
                Case Else
                    Continue For
            End Select

            If sFieldList <> "" Then sFieldList &= ","
            If sValues <> "" Then sValues &= ","
            sFieldList &= sKey
            sValues &= sData
        Next

        sSql = "INSERT INTO " & _tableName & " ( " & sFieldList & " ) values (" & sValues & ")"

        Console.WriteLine(sSql)
        Try
            pCnt.Execute(sSql, 0)
        Catch ex As Exception
            WriteErr(ex, sSql)
            Return False
        End Try

        Try
            RNo = pCnt.GetNewRNo()
        Catch ex As Exception
            WriteErr(ex)
            RNo = -1
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Skips upddate as well as rno, matching CreateInsertSQL, and does not echo the statement.
    ''' </summary>
    Public Function AddNew(ByRef pCnt As RMDB) As Boolean
        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)

        Dim sSql As String, sFieldList As String = "", sKey As String, sData As String = "", sValues As String = ""
        Dim eFType As FitsDataType

        sFieldList = ""
        sValues = ""
        For Each sKey In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "upddate" OrElse sKey = "rno" Then Continue For

            sData = Item(sKey)
            eFType = DataType(sKey)
            Select Case eFType
                Case FitsDataType.DateTime
                    If sKey = "filedate" Then
                        sData = pCnt.GetDateString
                    Else
                        If sData = "" Then
                            sData = "NULL"
                        Else
                            sData = pCnt.QuotDate(sData)
                        End If
                    End If
                Case FitsDataType.Numeric
                    sData = ValFS(sData)
                Case FitsDataType.Text
                    sData = QuotStr(sData)
                Case Else
                    Continue For
            End Select

            If sFieldList <> "" Then sFieldList &= ","
            If sValues <> "" Then sValues &= ","
            sFieldList &= sKey
            sValues &= sData
        Next

        sSql = "INSERT INTO " & _tableName & " ( " & sFieldList & " ) values (" & sValues & ")"
        Try
            pCnt.Execute(sSql, 0)
        Catch ex As Exception
            WriteErr(ex, sSql)
            Return False
        End Try

        Try
            RNo = pCnt.GetNewRNo()
        Catch ex As Exception
            WriteErr(ex)
            RNo = -1
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Every typed schema column except filedate and rno is written; a column with no value in the
    ''' row becomes NULL, ValFS("") or QuotStr(""), so the update overwrites columns the caller
    ''' never set.
    ''' </summary>
    Public Function Update(ByRef pCnt As ADODB.Connection) As Boolean
        Dim sSql As String = ""
        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)
        Dim sKey As String, sData As String
        Dim eFType As FitsDataType

        For Each sKey In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "filedate" OrElse sKey = "rno" Then Continue For

            sData = ""
            If _data.ContainsKey(sKey) Then sData = _data(sKey)
            eFType = DataType(sKey)
            Select Case eFType
                Case FitsDataType.DateTime
                    If sKey = "upddate" Then
                        ' upddate always takes gGetDate, unquoted, whatever value the row holds.
                        sData = gGetDate
                    Else
                        If sData = "" Then
                            sData = "NULL"
                        Else
                            sData = QuotDate(sData)
                        End If
                    End If
                Case FitsDataType.Numeric
                    sData = ValFS(sData)
                Case FitsDataType.Text
                    sData = QuotStr(sData)
                Case Else
                    Continue For
            End Select

            If sSql <> "" Then sSql &= ","
            sSql &= sKey & "=" & sData
        Next

        ' Example: RNo 5, data {name "A"} and the schema above give " update table set
        ' name=QuotStr("A") where rno = 5"; adding an upddate DateTime column appends
        ' upddate=gGetDate to the set list.
        sSql = " update " & _tableName & " set " & sSql & " where rno = " & RNo
        Try
            pCnt.Execute(sSql)
            Return True
        Catch ex As Exception
            WriteErr(ex, sSql)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as the ADO overload, except that the connection supplies the upddate value and the date
    ''' quoting.
    ''' </summary>
    Public Function Update(ByRef pCnt As FitsConnection) As Boolean
        Dim sSql As String = ""
        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)

        Dim sKey As String, sData As String
        Dim eFType As FitsDataType

        For Each sKey In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "filedate" OrElse sKey = "rno" Then Continue For

            sData = ""
            If _data.ContainsKey(sKey) Then sData = _data(sKey)
            eFType = DataType(sKey)
            Select Case eFType
                Case FitsDataType.DateTime
                    If sKey = "upddate" Then
                        sData = pCnt.GetDateString
                    Else
                        If sData = "" Then
                            sData = "NULL"
                        Else
                            sData = pCnt.QuotDate(sData)
                        End If
                    End If
                Case FitsDataType.Numeric
                    sData = ValFS(sData)
                Case FitsDataType.Text
                    sData = QuotStr(sData)
                Case Else
                    Continue For
            End Select

            If sSql <> "" Then sSql &= ","
            sSql &= sKey & "=" & sData
        Next

        sSql = " update " & _tableName & " set " & sSql & " where rno = " & RNo
        Try
            pCnt.Execute(sSql, 0)
            Return True
        Catch ex As Exception
            WriteErr(ex, sSql)
            Return False
        End Try
    End Function

    Public Function Update(ByRef pCnt As RMDB) As Boolean
        Dim sSql As String = ""
        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)
        Dim sKey As String, sData As String
        Dim eFType As FitsDataType

        For Each sKey In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "filedate" OrElse sKey = "rno" Then Continue For

            sData = ""
            If _data.ContainsKey(sKey) Then sData = _data(sKey)
            eFType = DataType(sKey)
            Select Case eFType
                Case FitsDataType.DateTime
                    If sKey = "upddate" Then
                        sData = pCnt.GetDateString
                    Else
                        If sData = "" Then
                            sData = "NULL"
                        Else
                            sData = pCnt.QuotDate(sData)
                        End If
                    End If
                Case FitsDataType.Numeric
                    sData = ValFS(sData)
                Case FitsDataType.Text
                    sData = QuotStr(sData)
                Case Else
                    Continue For
            End Select

            If sSql <> "" Then sSql &= ","
            sSql &= sKey & "=" & sData
        Next

        sSql = " update " & _tableName & " set " & sSql & " where rno = " & RNo
        Try
            pCnt.Execute(sSql, 0)
            Return True
        Catch ex As Exception
            WriteErr(ex, sSql)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An RNo of 0 means the row has not been inserted through this instance or loaded with an rno,
    ''' so it is inserted; any other value, -1 included, is used as the key of an update.
    ''' </summary>
    Public Function Save(ByRef pCnt As FitsConnection) As Boolean
        If RNo = 0 Then
            Return AddNew(pCnt)
        Else
            Return Update(pCnt)
        End If
    End Function

    Public Function Save(ByRef pCnt As RMDB) As Boolean
        If RNo = 0 Then
            Return AddNew(pCnt)
        Else
            Return Update(pCnt)
        End If
    End Function

    Public ReadOnly Property TableName() As String
        Get
            Return _tableName
        End Get
    End Property

    ''' <summary>
    ''' Kept as a string under "rno" in the value map, so a loaded rno column and this property are
    ''' the same value; the getter converts it with ValFS.
    ''' </summary>
    Public Property RNo() As Long
        Get
            Return ValFS(Item("rno"))
        End Get
        Set(ByVal Value As Long)
            Item("rno") = Value
        End Set
    End Property

    Public Property Remark() As String
        Get
            Return Item("remark")
        End Get
        Set(ByVal Value As String)
            Item("remark") = Value
        End Set
    End Property

    ''' <summary>
    ''' The insert builders other than AddNew_KA replace this value, and the update builders never
    ''' write it.
    ''' </summary>
    Public Property FileDate() As String
        Set(ByVal Value As String)
            Item("filedate") = Value
        End Set
        Get
            Return Item("filedate")
        End Get
    End Property

    Public Property UpdDate() As String
        Set(ByVal Value As String)
            Item("upddate") = Value
        End Set
        Get
            Return Item("upddate")
        End Get
    End Property

    Public Property UserID() As String
        Get
            Return Item("userid")
        End Get
        Set(ByVal Value As String)
            Item("userid") = Value
        End Set
    End Property

    ''' <summary>
    ''' Groups the ADO field types into DateTime, Numeric and Text; every other type, such as
    ''' boolean or binary, becomes Unknown and is later left out of inserts and updates.
    ''' </summary>
    Private Function GetFieldType(ByVal piIndex As Integer, ByVal pRecordset As ADODB.Recordset) As FitsDataType
        Select Case pRecordset.Fields(piIndex).Type
            Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp, ADODB.DataTypeEnum.adFileTime
                Return FitsDataType.DateTime
            Case ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adUnsignedSmallInt, ADODB.DataTypeEnum.adUnsignedBigInt, ADODB.DataTypeEnum.adUnsignedInt, ADODB.DataTypeEnum.adUnsignedTinyInt, ADODB.DataTypeEnum.adUnsignedBigInt, ADODB.DataTypeEnum.adVarNumeric
                Return FitsDataType.Numeric
            Case ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adLongVarWChar
                Return FitsDataType.Text
            Case Else
                Return FitsDataType.Unknown
        End Select
    End Function

    Private Sub GetSchema(ByRef pCnt As ADODB.Connection)
        ' Errors are reported and leave _schema empty, so the insert or update built afterwards
        ' lists no columns.
        Try
            Dim sSql As String, pRst As ADODB.Recordset
            ' The condition matches no row, so the query returns only the column names and types.
            sSql = "select * from " & _tableName & "  where 1 <> 1 "
            pRst = pCnt.Execute(sSql)
            GetSchema(pRst)
        Catch ex As Exception
            WriteErr(ex)
        End Try
    End Sub

    Private Sub GetSchema(ByRef pCnt As RMDB)
        Try
            Dim sSql As String, pRst As RMRST
            sSql = "select * from " & _tableName & "  where 1 <> 1 "
            pRst = pCnt.Execute(sSql, 0)
            ' The RMDB result is read through IRecordSetBase, whose DataType already gives a
            ' FitsDataType.
            GetSchema(CType(pRst, IRecordSetBase))
        Catch ex As Exception
            WriteErr(ex)
        End Try
    End Sub
    Private Sub GetSchema(ByRef pCnt As FitsConnection)
        Try
            Dim sSql As String, pRst As FitsRS
            sSql = "select * from " & _tableName & "  where 1 <> 1 "
            pRst = pCnt.Execute(sSql, 0)
            ' The FitsConnection result is read through its ADO recordset, so its types go through
            ' GetFieldType.
            GetSchema(pRst.ADORecordset)
        Catch ex As Exception
            WriteErr(ex)
        End Try
    End Sub
    Private Sub GetSchema(ByVal pRecordset As IRecordSetBase)
        ' Returns early once a schema is cached, so a later call with another recordset changes
        ' nothing.
        If _schema.Count > 0 Then Exit Sub
        _schema.Clear()
        Dim iIndex As Integer, sName As String, eType As FitsDataType

        For iIndex = 0 To pRecordset.FieldCount - 1
            ' The column name comes from the recordset's default indexer, and the type comes
            ' straight from its DataType.
            sName = pRecordset(iIndex)
            eType = pRecordset.DataType(iIndex)
            ' Add throws if two column names are equal after lowercasing.
            _schema.Add(sName.ToLower, eType)
        Next
    End Sub

    Private Sub GetSchema(ByVal pRecordset As ADODB.Recordset)
        If _schema.Count > 0 Then Exit Sub
        _schema.Clear()
        Dim iIndex As Integer, sName As String, eType As FitsDataType

        For iIndex = 0 To pRecordset.Fields.Count - 1
            sName = pRecordset.Fields(iIndex).Name
            eType = GetFieldType(iIndex, pRecordset)
            ' Names are lowercased so they match the keys that Item and GetData use.
            _schema.Add(sName.ToLower, eType)
        Next
    End Sub

    Public Sub GetData(ByVal pRecordset As ADODB.Recordset)
        ' Clearing first means a null or exhausted recordset leaves the row empty, rno included,
        ' so RNo then reads from an empty value.
        _data.Clear()
        If pRecordset Is Nothing Then Exit Sub
        If pRecordset.EOF Then Exit Sub
        Dim iIndex As Integer, sName As String, sData As String
        For iIndex = 0 To pRecordset.Fields.Count - 1
            sName = pRecordset.Fields(iIndex).Name
            ' Concatenating with "" turns a null field into "", which FormatDate leaves as "" and
            ' the builders later write as NULL.
            sData = pRecordset.Fields(iIndex).Value & ""
            If GetFieldType(iIndex, pRecordset) = FitsDataType.DateTime Then
                ' Example: a 19-character date and time value comes back in gCalendar plus
                ' HH:mm:ss, and a 10-character date comes back in gCalendar alone.
                sData = FormatDate(sData)
            End If
            ' Only the current row is read; the recordset is not moved.
            _data.Add(sName.ToLower, sData)
        Next
    End Sub
    ''' <summary>
    ''' Same as the ADO overload, but names, values and types come from the IRecordSetBase members.
    ''' </summary>
    Public Sub GetData(ByVal pRecordset As IRecordSetBase)
        _data.Clear()
        If pRecordset Is Nothing Then Exit Sub
        If pRecordset.EOF Then Exit Sub
        Dim iIndex As Integer, sName As String, sData As String
        For iIndex = 0 To pRecordset.FieldCount - 1
            sName = pRecordset(iIndex)
            sData = pRecordset.Item(iIndex)
            If pRecordset.DataType(iIndex) = FitsDataType.DateTime Then
                sData = FormatDate(sData)
            End If
            _data.Add(sName.ToLower, sData)
        Next
    End Sub

    ''' <summary>
    ''' Drops the values, rno included, but keeps the table name and the cached schema.
    ''' </summary>
    Public Sub Clear()
        _data.Clear()
    End Sub

    ''' <summary>
    ''' A negative row, the default, means the grid's last row. Grid columns with no name are
    ''' skipped, and a named column with no matching value gets "".
    ''' </summary>
    Public Sub FillToGrid(ByRef pGrid As FitsGrid, Optional ByVal piRow As Integer = -1)
        If pGrid Is Nothing Then Exit Sub
        If piRow < 0 Then piRow = pGrid.LastRow

        Dim iCol As Integer, sFieldName As String
        For iCol = 0 To pGrid.LastCol
            sFieldName = pGrid.ColumnName(iCol)
            If sFieldName Is Nothing OrElse sFieldName = "" Then Continue For
            pGrid.Item(piRow, iCol) = Item(sFieldName)
        Next
    End Sub

    ''' <summary>
    ''' Returns Unknown for a column missing from the schema, which is every column until a schema
    ''' has been read.
    ''' </summary>
    Default Public ReadOnly Property DataType(ByVal psKey As String) As FitsDataType
        Get
            If _schema.ContainsKey(psKey.ToLower) Then
                Return _schema(psKey.ToLower)
            Else
                Return FitsDataType.Unknown
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter returns "" for a missing column; the setter adds the column or replaces its
    ''' value.
    ''' </summary>
    Public Property Item(ByVal psKey As String) As String
        Get
            If _data.ContainsKey(psKey.ToLower) Then
                Return _data(psKey.ToLower)
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If _data.ContainsKey(psKey.ToLower) Then
                _data(psKey.ToLower) = Value
            Else
                _data.Add(psKey.ToLower, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Puts the record dictionary from the RMRST in place of the current values; when GetRecord
    ''' gives Nothing it returns False and leaves the values as they were.
    ''' </summary>
    Public Function GetDataByRM(ByVal pRST As RMRST) As Boolean
        Dim dic As Dictionary(Of String, String)
        dic = pRST.GetRecord
        If dic Is Nothing Then Return False
        ' Keys are not lowercased here, unlike in GetData.
        _data = dic

        Return True
    End Function
End Class
