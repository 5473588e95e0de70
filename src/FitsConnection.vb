Option Compare Text
Option Explicit On

Imports ADODB

Public Class FitsConnection
    ''' <summary>
    ''' The live ADO connection. It is Nothing before a successful Open, after a failed Open and
    ''' after Close, and most members below check for that before touching it.
    ''' </summary>
    Private mCnt As ADODB.Connection = Nothing
    ''' <summary>
    ''' Connection string kept from the last non-empty Open argument, so that a later Open() with no
    ''' argument reconnects with the same settings.
    ''' </summary>
    Private msCntStr As String = ""
    ''' <summary>
    ''' Delimiter that QuotDate puts around date literals. SetDBType sets it to '#' for Jet and a
    ''' single quote for the other dialects.
    ''' </summary>
    Private msQuotChar As String = ""
    ''' <summary>
    ''' Dialect-specific SQL expression for the current timestamp. It is pasted unquoted into the
    ''' INSERT and UPDATE statements built by the parameter, code and log methods.
    ''' </summary>
    Private msGetDateString As String = ""
    Private mbOpen As Boolean = False
    ''' <summary>
    ''' Dialect-specific query that GetNewRNo runs to read the key generated by the last insert.
    ''' </summary>
    Private msGetNewRNo As String = ""
    ''' <summary>
    ''' Dialect chosen by SetDBType. Many queries branch on it, and Postgres gets case-insensitive
    ''' upper() comparisons.
    ''' </summary>
    Private mType As DBType
    ''' <summary>
    ''' Shared statement buffer. Most lookup and write methods overwrite it with the SQL they build,
    ''' and ExecuteSet, ExecuteCMD and Execute fall back to it when called with an empty argument.
    ''' </summary>
    Private _SQL As String


    ''' <summary>
    ''' Opens immediately. If the connection fails, Open logs the error and leaves mCnt as Nothing,
    ''' so callers should check IsOpen rather than rely on the constructor.
    ''' </summary>
    Public Sub New(ByVal psConnectionString As String)
        Open(psConnectionString)
    End Sub
    ''' <summary>
    ''' Wraps an already created connection without storing its string, so ConnectionString stays
    ''' empty. With an empty psCntStr, SetDBType reads Provider and ConnectionString from pCnt, so
    ''' pCnt must not be Nothing in that case.
    ''' </summary>
    Public Sub New(ByRef pCnt As ADODB.Connection, Optional ByVal psCntStr As String = "")
        mCnt = pCnt
        Me.SetDBType(psCntStr)
        Return
    End Sub

    Public Property SQL() As String
        Get
            Return Me._SQL
        End Get
        Set(ByVal Value As String)
            Me._SQL = Value
        End Set
    End Property


    ''' <summary>
    ''' Empty argument with no stored string closes the connection and returns False. Empty argument
    ''' with a stored string reopens with that string. Otherwise the new string is stored first and
    ''' then used.
    ''' </summary>
    Public Function Open(Optional ByVal psConnectionString As String = "",
        Optional ByVal piCommandTimeOut As Integer = 0) As Boolean
        Dim ex As Exception

        '### Close Connection
        If psConnectionString = "" AndAlso msCntStr = "" Then
            If Not mCnt Is Nothing Then mCnt.Close()
            mCnt = Nothing
            Open = False
            Exit Function
        End If

        If psConnectionString <> "" Then
            msCntStr = psConnectionString
        End If

        ' Any existing open connection is closed and replaced by a fresh object rather than
        ' reused.
        If Not mCnt Is Nothing AndAlso mCnt.State <> ObjectStateEnum.adStateClosed Then mCnt.Close()
        mCnt = New ADODB.Connection
        mCnt.ConnectionString = msCntStr
        ' Uses a client-side cursor and a 7-second connect timeout. A command timeout of 0, the
        ' default here, means ADO waits without limit.
        mCnt.CursorLocation = CursorLocationEnum.adUseClient
        mCnt.ConnectionTimeout = 7
        mCnt.CommandTimeout = piCommandTimeOut
        ' On failure the error is logged together with the connection string, mCnt is cleared and
        ' False is returned. The dialect is only detected after a successful open.
        Try
            mCnt.Open()
        Catch ex
            WriteErr(ex, _T("連線失敗", "") & msCntStr)
            mCnt = Nothing
            Open = False
            Exit Function
        End Try
        SetDBType(msCntStr)
        Return True
    End Function

    Public Sub Close()
        ' Close swallows any error from the provider, so calling it twice or on a broken
        ' connection does nothing visible.
        Try
            If Not mCnt Is Nothing Then
                mCnt.Close()
                mCnt = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Transaction calls pass straight to ADO and silently do nothing when there is no connection.
    ''' The caller must pair BeginTrans with CommitTrans or RollbackTrans itself.
    ''' </summary>
    Public Sub CommitTrans()
        If Not mCnt Is Nothing Then mCnt.CommitTrans()
    End Sub
    Public Sub RollbackTrans()
        If Not mCnt Is Nothing Then mCnt.RollbackTrans()
    End Sub

    Public Sub BeginTrans()
        If Not mCnt Is Nothing Then mCnt.BeginTrans()
    End Sub

    Public ReadOnly Property ConnectionString() As String
        Get
            Return msCntStr
        End Get
    End Property

    ''' <summary>
    ''' Reduces the connection to a short key, then sets the timestamp expression, date delimiter,
    ''' identity query and DBType for that key. A key that matches no case, including an empty one,
    ''' gets the SQL Server settings.
    ''' </summary>
    Public Sub SetDBType(Optional ByVal psCntStr As String = "")
        Dim s As String = ""
        Dim v, ConnStr As Object
        ' With no string given, the live connection is inspected. PostgreSQL or SQLite3 in its
        ' ConnectionString wins; otherwise the first 7 characters of Provider are used. For
        ' example, Provider "MSDASQL.1" gives "MSDASQL" and the Postgres settings.
        If psCntStr = "" Then
            v = mCnt.Provider
            ConnStr = mCnt.ConnectionString
            ' InStr returns a 1-based position, so the keyword must appear after the first
            ' character. That holds for the usual "Provider=..." or "Driver=..." form.
            If InStr(1, CStr(ConnStr), "PostgreSQL", CompareMethod.Text) > 1 Then
                s = "POSTGRE"
            ElseIf InStr(1, CStr(ConnStr), "SQLite3", CompareMethod.Text) > 1 Then
                s = "SQLITE3"
            Else
                s = UCase(Left(CStr(v), 7))
            End If
        Else
            ' With a string given, the keywords are checked in order: PostgreSQL, SQLite3,
            ' SQLOLEDB, Microsoft.Jet, MSDAORA. The first match wins, and no match leaves the key
            ' empty.
            If InStr(1, psCntStr, "PostgreSQL", CompareMethod.Text) > 1 Then
                s = "POSTGRE"
            ElseIf InStr(1, psCntStr, "SQLite3", CompareMethod.Text) > 1 Then
                s = "SQLITE3"
            ElseIf InStr(1, psCntStr, "SQLOLEDB", CompareMethod.Text) > 1 Then
                s = "SQLOLEDB"
            ElseIf InStr(1, psCntStr, "Microsoft.Jet", CompareMethod.Text) > 1 Then
                s = "MICROSO"
            ElseIf InStr(1, psCntStr, "MSDAORA", CompareMethod.Text) > 1 Then
                s = "MSDAORA"
            End If
        End If

        Select Case s
            Case "SQLOLED"  'SQL Server
                msGetDateString = "getDate()"
                msQuotChar = "'"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                mType = DBType.MSSQL
            Case "SQLITE3"  'SQLite
                msGetDateString = "strftime('%Y-%m-%d %H:%M:%S' , 'now', 'localtime')"
                msQuotChar = "'"
                msGetNewRNo = " SELECT last_insert_rowid() AS NewRNo "
                mType = DBType.SQLite
            Case "MSDAORA"  'Oracle
                msGetDateString = "SYSDATE"
                msQuotChar = "'"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                mType = DBType.Oracle
            Case "MSDASQL"
                msGetDateString = "now()"
                msQuotChar = "'"
                msGetNewRNo = " SELECT lastVal() AS NewRNo "
                mType = DBType.Postgres
            Case "MICROSO"  'Microsoft.Jet
                msGetDateString = "now()"
                ' Jet expects date literals as #value#, so QuotDate wraps dates in '#' only for
                ' Access.
                msQuotChar = "#"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                mType = DBType.Access
            Case "POSTGRE"  'PostgresSQL
                msGetDateString = "now()"
                msQuotChar = "'"
                msGetNewRNo = " SELECT lastVal() AS NewRNo "
                mType = DBType.Postgres
            Case Else
                msGetDateString = "getDate()"
                msQuotChar = "'"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                mType = DBType.MSSQL
        End Select
    End Sub
    Public ReadOnly Property Connection() As ADODB.Connection
        Get
            Return mCnt
        End Get
    End Property

    Public ReadOnly Property Dscp() As DBType
        Get
            Return mType
        End Get
    End Property
    ''' <summary>
    ''' Default indexed property. conn(type, code) returns the Remark column of the matching xxCODE
    ''' row, or "" when there is no connection or no row.
    ''' </summary>
    Default ReadOnly Property [CodeRemark](ByVal psCodeType As String, ByVal psCode As String) As String
        Get
            Dim s As String = ""
            If mCnt Is Nothing Then
                Return ""
            End If
            If Me.GetCode(psCodeType, psCode, "", "", s) Then
                Return s
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' True only when the connection exists and ADO reports it fully open. Closed, connecting or
    ''' executing states all count as not open.
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean
        Get
            If mCnt Is Nothing Then
                Return False
            ElseIf mCnt.State <> ObjectStateEnum.adStateOpen Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property GetDateString() As String
        Get
            Return msGetDateString
        End Get
    End Property

    ''' <summary>
    ''' Formats the date with the pattern in gCalendar, then defers to the string overload for
    ''' validation and quoting.
    ''' </summary>
    Public Function QuotDate(ByVal pdDate As Date) As String
        Dim s As String = Format(pdDate, gCalendar)
        Return QuotDate(s)
    End Function
    ''' <summary>
    ''' Trims the text. If IsDate rejects it, returns the bare word null so that SQL built by
    ''' concatenation stores NULL. Otherwise it wraps the text in the dialect delimiter, giving
    ''' #text# on Access and 'text' elsewhere.
    ''' </summary>
    Public Function QuotDate(ByVal psDate As String) As String
        Dim s As String = psDate.Trim
        If Not IsDate(s) Then
            Return "null"
        End If
        Return msQuotChar + s + msQuotChar
    End Function

    ''' <summary>
    ''' Opens a static, read-only, client-side recordset and wraps it in FitsRS with True as the
    ''' third argument. Errors are logged with the SQL and rethrown.
    ''' </summary>
    Public Function ExecuteSet(Optional ByVal psSQL As String = "") As FitsRS
        Dim pSQL As String = ""
        ' An empty argument runs whatever the SQL property currently holds, so a caller can build
        ' SQL first and call this with no argument.
        If psSQL = "" Then
            pSQL = SQL
        Else
            pSQL = psSQL
        End If

        Try
            Dim iRS As New ADODB.Recordset
            iRS.CursorLocation = CursorLocationEnum.adUseClient
            iRS.Open(pSQL, mCnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)
            ExecuteSet = New FitsRS(iRS, "", True)
        Catch ex As Exception
            WriteErr(ex, pSQL)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns False only when there is no connection. SQL failures are logged and rethrown, not
    ''' turned into False. The affected row count comes back through piRecAffected.
    ''' </summary>
    Public Function ExecuteCMD(Optional ByVal psSQL As String = "",
        Optional ByRef piRecAffected As Integer = 0) As Boolean
        If mCnt Is Nothing Then
            Return False
        End If
        Dim pSQL As String = ""
        If psSQL = "" Then
            pSQL = SQL
        Else
            pSQL = psSQL
        End If
        Try
            mCnt.Execute(pSQL, piRecAffected)
        Catch ex As Exception
            WriteErr(ex, pSQL)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Like ExecuteCMD, but it returns the recordset from Connection.Execute wrapped in FitsRS with
    ''' False as the third argument. It returns Nothing when there is no connection.
    ''' </summary>
    Public Function Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As FitsRS
        Dim iRS As Recordset
        If mCnt Is Nothing Then
            Return Nothing
        End If
        Dim pSQL As String = ""
        If psSQL = "" Then
            pSQL = SQL
        Else
            pSQL = psSQL
        End If
        Try
            iRS = mCnt.Execute(pSQL, piRecAffected)
        Catch ex As Exception
            WriteErr(ex, pSQL)
            Throw ex
        End Try
        Return New FitsRS(iRS, "", False)
    End Function

    ''' <summary>
    ''' The getter returns psDefValue whenever GetParamValue fails, and that includes a stored empty
    ''' value. The setter upserts through SetParamValue and ignores its result.
    ''' </summary>
    Public Property [Param](ByVal psParamID As String,
        Optional ByVal psDefValue As String = "") As String
        Get
            Dim s As String = ""
            If Not Me.GetParamValue(psParamID, s) Then
                s = psDefValue
            End If
            Return s
        End Get
        Set(ByVal value As String)
            Me.SetParamValue(psParamID, value)
        End Set
    End Property
    '###  11/14/2013 - [_T("參變數名稱")]
    '###  11/14/2013 - [_T("參變數設定值")]
    Public Function GetParamValue(ByVal psParamID As String, ByRef psParamValue As String) As Boolean
        Dim iRS As Recordset
        Dim s As String
        If mCnt Is Nothing Then
            Return False
        End If

        ' A blank ID returns False without querying. On Postgres both sides are uppercased for a
        ' case-insensitive match; on other databases the comparison follows the database's own
        ' collation.
        s = psParamID.Trim
        If s = "" Then Return False

        Me.SQL = "select paramvalue from xxparam "
        If mType = DBType.Postgres Then
            Me.SQL += " WHERE upper(ParamID) = " + QuotStr(s.ToUpper, False)
        Else
            Me.SQL += " WHERE ParamID = " + QuotStr(s, False)
        End If

        ' No error handling here, so a failing query raises to the caller. Only the first matching
        ' row is read.
        iRS = mCnt.Execute(Me.SQL)
        ' A missing row and a row with a null or empty value both yield "" and False, so callers
        ' cannot tell them apart.
        If iRS.EOF Then
            psParamValue = ""
            Return False
        Else
            psParamValue = iRS.Fields(0).Value & ""
            If psParamValue = "" Then Return False
            Return True
        End If
    End Function

    Public Function SetParamValue(ByVal psParamID As String, ByRef psParamValue As String) As Boolean
        ' Update first, insert only if the update touched no row. The update stamps UpdDate and
        ' the insert stamps FileDate, both with the server timestamp expression.
        On Error GoTo ErrorHandler
        Dim lRecCount As Integer
        Dim bFlag As Boolean
        bFlag = False

        If mCnt Is Nothing Then
            GoTo ExitOutSetParamValue
        End If

        SQL = "Update xxPARAM "
        SQL = SQL & " Set ParamValue = " & QuotStr(psParamValue, False)
        SQL = SQL & " , UpdDate = " & msGetDateString
        If mType = DBType.Postgres Then
            SQL = SQL & " WHERE upper(ParamID) = " & QuotStr(psParamID.ToUpper, False)
        Else
            SQL = SQL & " WHERE ParamID = " & QuotStr(psParamID, False)
        End If
        lRecCount = 0

        ' ADO writes the affected row count into lRecCount, which decides whether the insert is
        ' needed.
        mCnt.Execute(SQL, lRecCount)
        If lRecCount < 1 Then
            SQL = "INSERT INTO xxPARAM (ParamID, ParamValue, FileDate) "
            SQL = SQL & " VALUES ( " & QuotStr(psParamID, False)
            SQL = SQL & " , " & QuotStr(psParamValue, False)
            SQL = SQL & " , " & msGetDateString & ")"
            mCnt.Execute(SQL, lRecCount)
            ' bFlag becomes True only after the update or the insert reports at least one row.
            If lRecCount < 1 Then GoTo ExitOutSetParamValue
        End If
        bFlag = True

' The normal path and the error path both end here. Any runtime error sends control to
' ErrorHandler, which reports the current SQL and returns with bFlag still False.
ExitOutSetParamValue:
        On Error Resume Next
        Return bFlag
ErrorHandler:
        Call ErrorProc("SetParamValue:" & SQL)
        GoTo ExitOutSetParamValue
        Resume Next
    End Function

    ''' <summary>
    ''' Looks up the xxCODE row by CodeType and Code and copies Dscp, ProgCode and Remark into the
    ''' ByRef arguments. When there is no connection or no row it returns False and leaves them
    ''' unchanged. Query errors are not caught.
    ''' </summary>
    Public Function GetCode(ByVal psCodeType As String, ByVal psCode As String,
        Optional ByRef psDscp As String = "",
        Optional ByRef psProgCode As String = "",
        Optional ByRef psRemark As String = "") As Boolean

        If mCnt Is Nothing Then GoTo ExitErr
        ' The new Recordset is replaced by the one that Execute returns.
        Dim iRS As New ADODB.Recordset
        Me.SQL = "Select *  from xxCODE "
        If mType = DBType.Postgres Then
            Me.SQL += " WHERE upper(CodeType) = " + QuotStr(psCodeType.ToUpper, False)
            Me.SQL += "   AND upper(Code) = " + QuotStr(psCode.ToUpper, False)
        Else
            Me.SQL += " WHERE CodeType = " + QuotStr(psCodeType, False)
            Me.SQL += "   AND Code = " + QuotStr(psCode, False)
        End If
        iRS = mCnt.Execute(Me.SQL)
        If iRS.EOF Then
            GoTo ExitErr
        End If
        ' Appending "" turns DBNull into an empty string, so a null column never raises here.
        psDscp = iRS.Fields("Dscp").Value & ""
        psProgCode = iRS.Fields("ProgCode").Value & ""
        psRemark = iRS.Fields("Remark").Value & ""

        Return True
ExitErr:
        Return False
    End Function

    '###  11/14/2013 - [_T("代碼類別")]
    '###  11/14/2013 - [_T("代碼")]
    '###  11/14/2013 - [_T("代碼說明")]

    Public Function GetCodeDscp(ByVal psCodeType As String, ByVal psCode As String, ByRef psDscp As String) As Boolean
        ' psDscp is passed on ByRef, so GetCode writes the description directly into the caller's
        ' variable.
        If mCnt Is Nothing Then
            Return False
        End If
        Return Me.GetCode(psCodeType, psCode, psDscp)
    End Function

    ''' <summary>
    ''' Reverse lookup: finds the Code whose description matches within a CodeType. It returns ""
    ''' when there is no connection or no row, and uses the first row if several share a
    ''' description.
    ''' </summary>
    Public ReadOnly Property Code(ByVal psCodeType As String,
                                  ByVal psDscp As String) As String
        Get
            If mCnt Is Nothing Then
                Return ""
            End If
            Dim iRS As New ADODB.Recordset
            Dim pCode As String
            Me.SQL = "Select *  from xxCODE "
            If mType = DBType.Postgres Then
                Me.SQL += " WHERE upper(CodeType) = " + QuotStr(psCodeType.ToUpper, False)
                Me.SQL += "   AND upper(Dscp) = " + QuotStr(psDscp.ToUpper, False)
            Else
                Me.SQL += " WHERE CodeType = " + QuotStr(psCodeType, False)
                Me.SQL += "   AND Dscp = " + QuotStr(psDscp, False)
            End If
            iRS = mCnt.Execute(Me.SQL)
            If iRS.EOF Then
                Return ""
            End If
            pCode = iRS.Fields("Code").Value & ""
            iRS.Close()
            Return pCode
        End Get
    End Property

    ''' <summary>
    ''' The getter returns "" for any failed lookup. The setter upserts the description using the
    ''' local pSQL, so the SQL property is left untouched.
    ''' </summary>
    Public Property CodeDscp(ByVal psCodeType As String,
                             ByVal psCode As String) As String
        Get
            Dim s As String = ""
            If Not Me.GetCodeDscp(psCodeType, psCode, s) Then s = ""
            Return s
        End Get
        Set(ByVal value As String)
            Dim iRS As Recordset
            Dim pSQL As String
            Dim pvRecCount As Integer
            pSQL = "select rno from xxcode "
            If mType = DBType.Postgres Then
                pSQL = pSQL & " where upper(codetype) = " & QuotStr(psCodeType.ToUpper, False)
                pSQL = pSQL & "      and upper(code) = " & QuotStr(psCode.ToUpper, False)
            Else
                pSQL = pSQL & " where codetype = " & QuotStr(psCodeType, False)
                pSQL = pSQL & "      and code = " & QuotStr(psCode, False)
            End If
            iRS = mCnt.Execute(pSQL)
            ' No existing row: insert a new one with the description and a server timestamp in
            ' FileDate, then stop.
            If iRS.EOF Then
                pSQL = " insert into xxcode ( codetype , code ,dscp ,filedate ) values ("
                pSQL = pSQL & QuotStr(psCodeType, False) & ","
                pSQL = pSQL & QuotStr(psCode, False) & ","
                pSQL = pSQL & QuotStr(value, False) & ","
                pSQL = pSQL & Me.GetDateString & ")"
                mCnt.Execute(pSQL)
                Exit Property
            End If

            ' Despite its name, pvRecCount holds the rno of the first matching row, and the update
            ' targets that single row by its key.
            pvRecCount = CInt(Val(iRS.Fields(0).Value & ""))
            pSQL = "update xxcode set dscp = " & QuotStr(value, False) & " where rno = " & pvRecCount
            mCnt.Execute(pSQL)
        End Set
    End Property


    '###  11/14/2013 - [_T("代碼類別")]
    '###  11/14/2013 - [_T("代碼說明")]
    '###  11/14/2013 - [_T("代碼程式")]

    Public Function GetProgCode(ByVal psCodeType As String, ByVal psCode As String, ByRef psProgCode As String) As Boolean
        If mCnt Is Nothing Then Return False
        ' A literal "" fills the psDscp slot, so the description GetCode finds is discarded and
        ' only ProgCode reaches the caller.
        Return Me.GetCode(psCodeType, psCode, "", psProgCode)
    End Function

    '########################################
    '### Record Login procedure of this DB
    '########################################

    Public Sub WriteAPLog(ByVal psProgID As String, ByVal psActionIDRemark As String, ByVal psLogMsg As String)
        ' Does nothing without a connection. Errors from the insert are not caught and raise to
        ' the caller.
        Dim pCurDate As String
        If mCnt Is Nothing Then
            Exit Sub
        End If

        ' If formatting today's date fails, the literal placeholder "YYYYMMDD" is stored instead,
        ' so the log row is still written.
        Try
            pCurDate = bmBase.FormatFS(CStr(Today), "yyyyMMdd")
        Catch ex As Exception
            pCurDate = "YYYYMMDD"
        End Try

        Me.SQL = "INSERT INTO xxAPLOG ( "
        Me.SQL = Me.SQL + " UserID, "
        Me.SQL = Me.SQL + " LoginWS, "
        Me.SQL = Me.SQL + " ProgID, "
        Me.SQL = Me.SQL + " ActionID, "
        Me.SQL = Me.SQL + " LogMsg, "
        Me.SQL = Me.SQL + " Remark, "
        Me.SQL = Me.SQL + " FileDate "
        Me.SQL = Me.SQL + " ) VALUES ( "
        ' The user comes from bmBase.gUserID and the workstation from the machine name. The
        ' ActionID column receives the yyyyMMdd date string, Remark receives psActionIDRemark, and
        ' FileDate gets the server timestamp.
        Me.SQL = Me.SQL + QuotStr(bmBase.gUserID, False) + ", "
        Me.SQL = Me.SQL + QuotStr(My.Computer.Name, False) + ", "
        Me.SQL = Me.SQL + QuotStr(psProgID, False) + ", "
        Me.SQL = Me.SQL + QuotStr(pCurDate, False) + ", "
        Me.SQL = Me.SQL + QuotStr(psLogMsg, False) + ", "
        Me.SQL = Me.SQL + QuotStr(psActionIDRemark, False) + ", "
        Me.SQL = Me.SQL + msGetDateString + ") "

        mCnt.Execute(Me.SQL)
    End Sub

    ''' <summary>
    ''' The table and field names are concatenated into the statement as given, so they must be
    ''' valid identifiers. Returns True even when no row matched, and False only if execution
    ''' throws.
    ''' </summary>
    Public Function DelByKey(ByVal psTableName As String,
         ByVal psKeyField As String, ByVal psKey As String) As Boolean
        If mCnt Is Nothing Then
            Return False
        End If
        Me.SQL = "DELETE From " & psTableName
        If mType = DBType.Postgres Then
            Me.SQL = Me.SQL & " WHERE upper(" & psKeyField & ") = " & QuotStr(psKey.ToUpper, False)
        Else
            Me.SQL = Me.SQL & " WHERE " & psKeyField & " = " & QuotStr(psKey, False)
        End If
        Try
            mCnt.Execute(Me.SQL)
        Catch ex As Exception
            WriteErr(ex, "DelByKey", Me.SQL)
            Return False
        End Try
        Return True
    End Function

    Public Function DelByRNo(ByVal psTableName As String,
        ByVal piRNo As Long) As Boolean
        If mCnt Is Nothing Then
            Return False
        End If
        Me.SQL = "DELETE From " & psTableName
        ' rno is numeric and is appended unquoted, so one call can affect at most the row with
        ' that key.
        Me.SQL = Me.SQL & " WHERE rno = " & piRNo
        Try
            mCnt.Execute(Me.SQL)
        Catch ex As Exception
            WriteErr(ex, "DelByRNo", Me.SQL)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the raw ADO recordset, not a FitsRS. It returns Nothing when there is no connection
    ''' or the query fails, and an empty recordset when no row has that rno.
    ''' </summary>
    Public Function GetRecByRNo(ByVal psTableName As String,
      ByVal piRNo As Long) As ADODB.Recordset
        If mCnt Is Nothing Then
            Return Nothing
        End If
        Me.SQL = "select *  From " & psTableName
        Me.SQL = Me.SQL & " WHERE rno = " & piRNo
        Try
            Return mCnt.Execute(Me.SQL)
        Catch ex As Exception
            WriteErr(ex, "DelByRNo", Me.SQL)
            Return Nothing
        End Try
    End Function

    Public Function WriteText(ByVal psSQL As String,
                                ByVal psFileName As String, Optional ByVal pEncoding As System.Text.Encoding = Nothing) As Boolean
        ' Blank SQL returns False without touching the database. Execution errors log both the
        ' exception and the SQL and return False. Otherwise the result comes from
        ' FitsRS.WriteToFile with a comma delimiter.
        If psSQL.Trim = "" Then
            Return False
        End If
        Dim rs As FitsRS = Nothing

        Try
            rs = Execute(psSQL)
        Catch ex As Exception
            WriteErr(ex, "FitsConnection.WriteText")
            WriteLog(psSQL)
            Return False
        End Try
        If rs Is Nothing Then Return False
        Return rs.WriteToFile(psFileName, pEncoding, "", False, True, ",")
    End Function

    ''' <summary>
    ''' Loads a comma-separated file into psTable. The first line lists the columns, and every later
    ''' line becomes one INSERT. pvRecCount counts every data line, including failed ones, and
    ''' pvErrCount counts failed inserts. True means the whole file was read, even if some inserts
    ''' failed.
    ''' </summary>
    Public Function LoadText(ByVal psFileName As String, ByVal psTable As String, ByRef pvRecCount As Integer, ByRef pvErrCount As Integer, Optional pEncoding As System.Text.Encoding = Nothing) As Boolean
        Dim f As System.IO.StreamReader
        Dim header, ln, Err, fields As String
        Dim parts, values, part As Object
        f = Nothing
        pvErrCount = 0
        pvRecCount = 0
        Err = ""
        fields = ""
        ln = ""

        ' Without an explicit encoding, the system's default ANSI code page is used to read the
        ' file.
        If pEncoding Is Nothing Then
            pEncoding = System.Text.Encoding.Default
        End If

        If Not My.Computer.FileSystem.FileExists(psFileName) Then
            Return False
        End If

        Try
            f = New System.IO.StreamReader(psFileName, pEncoding)
            header = f.ReadLine()

            parts = Split(header, ",")

            ' Despite its name, Err builds the column list: each header item goes through UnQuot
            ' and the results are joined with commas. For example, a header of "a","b" becomes
            ' a,b.
            For part = 0 To UBound(parts)
                If part = 0 Then
                    Err = UnQuot(parts(0))
                Else
                    Err = Err & "," & UnQuot(parts(part))
                End If
            Next

            'vSQL Loop
            Do While Not f.EndOfStream
                pvRecCount = pvRecCount + 1
                header = f.ReadLine()
                ' Values are split on every comma, so a value containing a comma becomes two
                ' fields and triggers the count check below.
                values = Split(header, ",")
                For part = 0 To UBound(values)
                    If Len(values(part)) < 1 Then
                        values(part) = "NULL"
                    End If
                    If Left(values(part), 1) = "#" Then
                        values(part) = Replace(values(part), "#", "'")
                    End If

                    If part = 0 Then
                        fields = values(0)
                    Else
                        fields = fields & "," & values(part)
                    End If
                Next
                vSQL = "INSERT INTO " & psTable & " ( " & Err & " )  Values ( " & fields & " ) "
                ' If the field count differs from the header, the mismatch is logged and the raw
                ' line is inserted unchanged instead of the converted values.
                If UBound(values) <> UBound(parts) Then
                    ln = _T("行號:", "") & pvRecCount & _T("欄位數不符,", "") & header
                    Call WriteLog(ln)
                    vSQL = "INSERT INTO " & psTable & " ( " & Err & " )  Values ( " & header & " ) "
                End If
                ' A failing insert is logged with its line, SQL and message, then skipped, so one
                ' bad row does not stop the load.
                Try
                    mCnt.Execute(vSQL)
                Catch ex As Exception
                    Call WriteLog(header)
                    Call WriteLog(vSQL)
                    If ex.Message <> "" Then Call WriteLog(ex.Message)
                    pvErrCount = pvErrCount + 1
                    Continue Do
                End Try
            Loop
            f.Close()
            Return True
        Catch ex As Exception
            WriteErr(ex, "bmADODB.LoadText2DB")
            If Not f Is Nothing Then f.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hands out the next sequence number for a NoCode/NoBy pair: piNoNext gets the number and
    ''' psNoStr the formatted string. Each dialect has its own mechanism, and False is returned if
    ''' the chosen helper fails or returns nothing.
    ''' </summary>
    Public Function GetNextXXNo(ByVal psNoCode As String, ByVal psNoBy As String, ByRef piNoNext As Integer,
                ByRef psNoStr As String) As Boolean
        Dim pSQL As String
        Dim iRS As Recordset
        If mCnt Is Nothing Then
            Return False
        End If
        pSQL = ""
        Select Case mType
            Case DBType.SQLite
                If Not getNoSQ3(psNoCode, psNoBy, piNoNext, psNoStr) Then
                    Return False
                End If
            Case DBType.Access
                If Not getNoMDB(psNoCode, psNoBy, piNoNext, psNoStr) Then
                    Return False
                End If
            Case DBType.Postgres
                ' On Postgres a server-side function getnonext returns the number and the
                ' formatted string as the columns pnonext and pnonextstr.
                Me.SQL = "Select * From getnonext( " + QuotStr(psNoCode, False) + ", " + QuotStr(psNoBy, False) + " )"
                iRS = mCnt.Execute(Me.SQL)
                If iRS.EOF Then
                    Return False
                End If
                piNoNext = CInt(Val(iRS.Fields("pnonext").Value & ""))
                psNoStr = iRS.Fields("pnonextstr").Value & ""
            Case DBType.MSSQL
                ' The SQL Server helper takes the string before the number, so its arguments are
                ' in a different order from the other helpers.
                If Not getNoNext(psNoCode, psNoBy, psNoStr, piNoNext) Then
                    Return False
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' SQLite path. A missing pair is inserted with NoNext 2 and the call returns 1. An existing
    ''' pair returns its current NoNext and increments the stored value. Any runtime error goes to
    ''' ErrorProc and returns False.
    ''' </summary>
    Private Function getNoSQ3(ByVal psNoCode As String, ByVal psNoBy As String, ByRef piNoNext As Long,
                          Optional ByRef psNoStr As String = "") As Boolean
        On Error GoTo ErrorHandler

        Dim pSQL As String = ""
        Dim iRS As ADODB.Recordset
        Dim lRecCount As Integer
        Dim pOutput As String = ""

        getNoSQ3 = False
        iRS = New ADODB.Recordset
        pSQL = "Select * From xxNO"
        pSQL = pSQL & " Where NoCode = " & QuotStr(psNoCode, False)
        pSQL = pSQL & "   And NoBy = " & QuotStr(psNoBy, False)
        iRS = mCnt.Execute(pSQL)
        If iRS.EOF Then
            pSQL = "Insert into xxNo (NoCode , NoBy, NoNext) values ("
            pSQL = pSQL & QuotStr(psNoCode, False) & " , " & QuotStr(psNoBy, False) & " , 2 ) "
            piNoNext = 1
        Else
            piNoNext = CLng(Val(iRS.Fields("NoNext").Value))
            pSQL = "Update xxNo Set NoNext = NoNext + 1 "
            pSQL = pSQL & " Where NoCode = " & QuotStr(psNoCode, False)
            pSQL = pSQL & "   And NoBy = " & QuotStr(psNoBy, False)
        End If
        mCnt.Execute(pSQL)
        ' Formats with the same two patterns as getNoMDB: numbers up to 999 get a dash and three
        ' digits, and larger numbers get four digits.
        If piNoNext > 999 Then
            psNoStr = psNoBy & FormatFS(piNoNext, "0000")
        Else
            psNoStr = psNoBy & FormatFS(piNoNext, "-000")
        End If
        getNoSQ3 = True

ExitOutgetNoSQ3:
        Exit Function
ErrorHandler:
        Call ErrorProc("getNoSQ3")
        GoTo ExitOutgetNoSQ3
        Resume Next
    End Function

    ''' <summary>
    ''' Access path. It opens an updatable dynamic recordset, then either adds a row with NoNext 2
    ''' and returns 1, or returns the current NoNext and stores NoNext + 1. Failures to open or
    ''' update return False.
    ''' </summary>
    Private Function getNoMDB(ByVal psNoCode As String, ByVal psNoBy As String, ByRef piNoNext As Long,
                          Optional ByRef psNoStr As String = "") As Boolean
        Dim iRS As ADODB.Recordset

        iRS = New ADODB.Recordset
        SQL = "Select * From xxNO"
        SQL = SQL & " Where NoCode = " & QuotStr(psNoCode, False)
        SQL = SQL & "   And NoBy = " & QuotStr(psNoBy, False)
        Try
            iRS.Open(SQL, mCnt, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        Catch ex As Exception
            Return False
        End Try
        If iRS.EOF Then
            iRS.AddNew()
            iRS.Fields("NoCode").Value = psNoCode
            iRS.Fields("NoBy").Value = psNoBy
            iRS.Fields("NoNext").Value = 2
            iRS.Fields("FileDate").Value = Now
            iRS.Fields("UpdDate").Value = Now
            piNoNext = 1
        Else
            iRS.Fields("UpdDate").Value = Now
            piNoNext = CLng(Val(iRS.Fields("NoNext").Value & ""))
            iRS.Fields("NoNext").Value = piNoNext + 1
        End If

        Try
            iRS.Update()
        Catch ex As Exception
            Return False
        End Try
        ' For example, with NoBy "A", the number 7 formats as "A-007" and 1234 formats as "A1234".
        ' Numbers of 10000 or more simply grow in width.
        If piNoNext > 999 Then
            psNoStr = psNoBy & Format(piNoNext, "0000")
        Else
            psNoStr = psNoBy & Format(piNoNext, "-000")
        End If
        Return True
    End Function

    Private Function getNoNext(ByVal psNoCode As String, ByVal psNoBy As String, ByRef psNoStr As String,
                                Optional ByRef piNoNext As Long = 0) As Boolean
        ' Calls the getNoNext stored procedure. Parameters.Refresh asks the server for the
        ' parameter list. Indices 1 and 2 take the inputs, and 3 (number) and 4 (formatted string)
        ' are read back, so the procedure's parameter order must match.
        Dim iCMD = New Command
        Try
            With iCMD
                .ActiveConnection = mCnt
                .CommandText = "getNoNext"
                .CommandType = CommandTypeEnum.adCmdStoredProc
                .Parameters.Refresh()
                .Parameters(1).Value = psNoCode
                .Parameters(2).Value = psNoBy
                .Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                psNoStr = .Parameters(4).Value & ""
                piNoNext = Convert.ToInt64(ValFS(.Parameters(3).Value & ""))

            End With
            Return True
        Catch exc As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a query whose condition 1 &lt;&gt; 1 returns no rows but still fails if the table is
    ''' missing. Any exception, whatever the cause, is reported as False.
    ''' </summary>
    Public Function TableExists(ByVal psTableName As String) As Boolean
        Dim iRS As ADODB.Recordset
        Dim pTableName As String

        If mCnt Is Nothing Then
            Return False
        End If

        pTableName = psTableName.Trim
        If pTableName = "" Then Return False

        Try
            SQL = "select * from " & pTableName & " where 1 <> 1 "
            iRS = mCnt.Execute(SQL)
            iRS.Close()
            Return True
        Catch exc As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same technique as TableExists: the select succeeds only if the named column exists in the
    ''' table.
    ''' </summary>
    Public Function FieldExists(ByVal psTableName As String,
                ByVal psFieldName As String) As Boolean
        Dim iRS As ADODB.Recordset
        Dim pTableName As String
        Dim pFieldName As String

        If mCnt Is Nothing Then
            Return False
        End If

        pTableName = psTableName.Trim
        pFieldName = psFieldName.Trim
        If pTableName = "" OrElse pFieldName = "" Then Return False

        Try
            Me.SQL = "select " & pFieldName & "  from " & pTableName & " where 1 <> 1 "
            iRS = mCnt.Execute(Me.SQL)
            iRS.Close()
            Return True
        Catch exc As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the dialect's last-insert query, so it must use the same connection right after the
    ''' INSERT. It returns 0 when the query yields no row.
    ''' </summary>
    Public Function GetNewRNo() As Long
        Dim iRS As Recordset
        iRS = mCnt.Execute(msGetNewRNo)
        If iRS.EOF Then
            Return 0
        End If
        Return Convert.ToInt64(ValFS(iRS.Fields(0).Value & ""))
    End Function

    ''' <summary>
    ''' True if at least one row has psKey equal to psValue. The query selects rno, so the table
    ''' must have that column.
    ''' </summary>
    Public Function DataExists(psTableName As String, ByVal psKey As String, ByVal psValue As String) As Boolean
        Dim iRS As Recordset
        Dim pSQL As String

        pSQL = "select rno from " & psTableName & " where " & psKey & "=" & QuotStr(psValue, False)

        iRS = mCnt.Execute(pSQL)
        Return Not iRS.EOF
    End Function

    ''' <summary>
    ''' Empties the table with a TRUNCATE statement and returns False on any exception, including a
    ''' dialect that does not support it.
    ''' </summary>
    Public Function Truncate(psTableName As String) As Boolean
        Try
            mCnt.Execute("truncate " & psTableName)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

End Class
