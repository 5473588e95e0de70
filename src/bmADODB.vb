Option Compare Text
Imports ADODB
''' <summary>
''' Every method here uses the module-level connection gCnt unless a connection is passed in, and
''' most build their SQL in the shared vSQL field. Under Option Compare Text, every string "=" test,
''' string Select Case and InStr call below ignores letter case. So "pg_sql" matches "PG_SQL", and
''' "postgresql" is found by a search for "PostgreSQL".
''' </summary>
Module bmADODB
    ''' <summary>
    ''' Main database connection, opened by InitGCNT or InitINIgCNT through ConnectADO. Any method
    ''' whose optional Connection argument is Nothing falls back to it.
    ''' </summary>
    Public gCnt As Connection
    ''' <summary>
    ''' Connection string last used to open gCnt. InitGCNT sets it to gDS after any password clause
    ''' has been appended.
    ''' </summary>
    Public gCntStr As String
    Public gGetNEWRNO As String = ""
    ''' <summary>
    ''' Pattern wildcard; SetDBType sets "%" in every one of its cases.
    ''' </summary>
    Public gWildCard As String = ""
    ' --- Cnt.DataSource 
    Public gDS As String = ""
    Public gDBUser As String = ""
    ''' <summary>
    ''' Database password, read from the registry by InitGCNT or typed in at the prompt in
    ''' InitINIgCNT.
    ''' </summary>
    Public gDBPwd As String = ""
    Public gIDMENUPwd As String = ""
    ''' <summary>
    ''' Database type tag set by SetDBType: "MS_SQL", "PG_SQL", "ACCESS", "ORACLE", "SQLITE" or
    ''' "SQL_DB". GetCodeDscp, SetParamValue, GetParamValue, GetNextXXNo and LoadText2DB branch on
    ''' it, so SetDBType has to run after connecting and before those calls.
    ''' </summary>
    Public gDBDscp As String = ""
    
    ''' <summary>
    ''' Shared buffer for SQL text. Most methods here overwrite it, so after a call it holds
    ''' whatever statement ran last, and callers cannot keep their own SQL in it across calls.
    ''' </summary>
    Public vSQL As String
    Public vRecAffected As Object

    ''' <summary>
    ''' Rights flags copied from the ID_Right row by SetRight. They keep their default values until
    ''' SetRight succeeds outside the IDE.
    ''' </summary>
    Public gDFlag, gUFlag, gAFlag, gPFlag, gQFlag As Object

    ''' <summary>
    ''' Application ID. Outside the IDE, InitGCNT uses it as the registry key for both the
    ''' connection string and the password.
    ''' </summary>
    Public gAPID As String
    ''' <summary>
    ''' SQL expression for the current time, set by SetDBType. SetParamValue, WriteAPLog and
    ''' UpdUserPwd paste it unquoted into their statements, so it must be valid SQL for the
    ''' connected database.
    ''' </summary>
    Public gGetDate As String = ""
    ''' <summary>
    ''' Date delimiter chosen by SetDBType: a single quote for most types, "#" for Access and
    ''' "TO_DATE" for Oracle.
    ''' </summary>
    Public gQuotDateChar As String = ""
    ''' <summary>
    ''' Group ID read by SetRight. Group "IDKIT" together with user "IDKIT" makes ChkRight grant
    ''' every right.
    ''' </summary>
    Public gGrpID As String = ""
    Public gUserPwd As String = ""
    ''' <summary>
    ''' Connection string of the menu database holding ID_User and ID_Right. SetRight opens its own
    ''' short-lived connection with it.
    ''' </summary>
    Public gIDMENUCNTSTR As String = ""
    Public gIDMENUTitle As String = ""
    ''' <summary>
    ''' Folder in which InitMsgDB expects IDMSG.MDB.
    ''' </summary>
    Public gWorkDir As String = ""

    ' x100000-05 check db size function combined with access limit
    Public Function CheckDBSizeMB(Optional piMaxDBSize As Integer = 1024, Optional pCnt As Connection = Nothing) As Object
        ' Any runtime error jumps to L1, is logged by ErrorSave and leaves with the False set
        ' below, so a failed size query counts as over the limit.
        On Error GoTo L1
        Dim Cnt As Connection
        Dim nMaxSizeMB As Integer '1GB
        Dim nCurDBSizeMB As Decimal
        Dim Rst As Recordset

        nMaxSizeMB = piMaxDBSize
        Cnt = Nothing
        CheckDBSizeMB = False
        If pCnt Is Nothing Then
            Cnt = gCnt
        Else
            Cnt = pCnt
        End If

        ' sysfiles.size counts 8 KB pages, so size * 8 / 1024 gives megabytes: 131072 pages give
        ' 1024 MB. Only the first returned row is read below.
        vSQL = " select (size * 8 / 1024 ) as dbsize from sysfiles where groupid = 1"
        Rst = Cnt.Execute(vSQL)
        nCurDBSizeMB = 0.0#
        ' An empty result is taken as 0 MB, which passes the check.
        If Rst.EOF Then
            nCurDBSizeMB = 0 '"".DB size read failed !!! ... go on...
        Else
            nCurDBSizeMB = Val(Rst.Fields(0).Value & "")
        End If
        ' The limit is inclusive: with the default 1024, a database of exactly 1024 MB returns
        ' False, and only sizes strictly below the limit reach True.
        If nCurDBSizeMB >= nMaxSizeMB Then
            Exit Function
        End If
        CheckDBSizeMB = True
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorSave("CheckDBSizeMB")
        GoTo L0
        Resume Next
    End Function

    '檢查TableExists
    Public Function TableExists(pCnt As Connection, pvTableName As String) As Boolean
        On Error GoTo L1
        Dim Rst As Recordset
        ' A Nothing connection or one that is not open returns False without running any query.
        TableExists = False
        If pCnt Is Nothing Then Exit Function
        If pCnt.State <> ObjectStateEnum.adStateOpen Then GoTo L0
        vSQL = "Select count(*) from " & pvTableName
        ' The 1 <> 1 condition makes the query return no rows, so only whether it runs matters. A
        ' missing table raises an error, and L1 turns that into False.
        vSQL = vSQL & " Where 1 <> 1 "
        Rst = pCnt.Execute(vSQL)
        If Rst Is Nothing Then GoTo L0
        TableExists = True
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorSave("bmADODB_TableExists")
        GoTo L0
        Resume Next
    End Function

    Public Function ChkRight(ByVal pvGrpID As String, ByVal pvProgID As String) As Boolean
        Dim Rst As ADODB.Recordset
        Dim RFlag As String = ""

        Rst = Nothing

        ' The IDKIT group and user pair, which SetRight sets when running in the IDE, skips the
        ' table and always gets True.
        If gGrpID = "IDKIT" And gUserID = "IDKIT" Then Return True

        Try
            vSQL = "Select * from ID_Right  Where GrpID = " & QuotStr(pvGrpID) & " And ProgID = " & QuotStr(pvProgID)
            Rst = gCnt.Execute(vSQL)
        Catch ex As Exception
            ' A failing query is logged and treated as no right.
            WriteErr(ex, "ADODB.ChkRight")
            Return False
        End Try

        If Rst.EOF Then
            Return False
        End If

        RFlag = Rst.Fields("RFlag").Value & ""

        ' Only an RFlag of "Y" grants the right. An empty flag, any other value, or a missing row
        ' denies it.
        If UCase(RFlag) <> "Y" Then
            Return False
        Else
            Return True
        End If
    End Function

    ' x100000-03 xxCode dscp read procedure standard programing....
    Public Function GetCodeDscp(psCodeType As String, psCode As String, ByRef psDscp As String, Optional ByRef psRemark As String = "", Optional ByRef pCnt As Connection = Nothing) As Boolean
        Dim Rst As Recordset = Nothing

        vSQL = "Select *  from xxCODE "
        ' On PostgreSQL the CodeType match ignores case because both sides are upper-cased. On
        ' other databases CodeType is compared as given, and Code is compared as given on all of
        ' them.
        If gDBDscp = "PG_SQL" Then
            vSQL = vSQL & " WHERE upper(CodeType) = " & QuotStr(UCase(psCodeType))
        Else
            vSQL = vSQL & " WHERE CodeType = " & QuotStr(psCodeType)
        End If
        vSQL = vSQL & "   AND Code = " & QuotStr(psCode)
        Try
            ' A passed connection takes precedence; otherwise gCnt is used.
            If Not pCnt Is Nothing Then
                Rst = pCnt.Execute(vSQL)
            Else
                Rst = gCnt.Execute(vSQL)
            End If
        Catch ex As Exception
            WriteErr(ex, "ADODB.getCodeDscp")
            Return False
        End Try

        ' When no row is found, False is returned and psDscp and psRemark keep their incoming
        ' values.
        If Rst.EOF Then
            Return False
        End If

        ' Only the first matching row is used, and the table must have both Dscp and Remark
        ' columns. Appending "" turns a NULL into an empty string.
        psDscp = Rst.Fields("Dscp").Value & ""
        psRemark = Rst.Fields("Remark").Value & ""
        Return True
    End Function

    ' 以參數執行 SQL: 每個 ? 依序取 pvArgs 的值 (字串為 adVarChar, 其他為 adInteger)
    Public Function CmdExecute(ByVal pCnt As ADODB.Connection, ByVal psSql As String, ByVal ParamArray pvArgs() As Object) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = pCnt
        cmd.CommandText = psSql
        ' Parameters bind to the "?" markers by position, so pvArgs must match the markers in
        ' order and count. Any value that is not a String, Nothing included, is sent as adInteger.
        ' Every parameter gets size 200 and the name "p".
        For Each v As Object In pvArgs
            cmd.Parameters.Append(cmd.CreateParameter("p", If(TypeOf v Is String, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adInteger), ADODB.ParameterDirectionEnum.adParamInput, 200, v))
        Next
        ' Errors from the command are not caught here and reach the caller.
        Return cmd.Execute()
    End Function

    ' x100000-04 moveup to bmADODB
    Public Function GetNextXXNo(psNoCode As String, psNoBy As String, ByRef piNoNext As Integer, ByRef psNoStr As String, Optional ByVal pCnt As Connection = Nothing) As Boolean
        Dim Rst As Recordset
        Dim SQL As String = ""

        If pCnt Is Nothing Then pCnt = gCnt

        ' The numbering route follows gDBDscp. Access uses getNoMDB, SQL Server uses the stored
        ' procedure getNoNext, and PostgreSQL uses the database function getnonext. SQLite, Oracle
        ' and "SQL_DB" fall to Case Else, which returns False and leaves the outputs untouched.
        Select Case gDBDscp
            Case "ACCESS"
                If getNoMDB(psNoCode, psNoBy, piNoNext, psNoStr, pCnt) = False Then
                    ' On failure the text built here is written to xxAPLOG through WriteAPLog,
                    ' with the assembly name as the program ID.
                    SQL = bmBase._T("編號程序錯誤") & "-NoCode:" & psNoCode & "/NoBy:" & psNoBy
                    WriteAPLog(My.Application.Info.AssemblyName, "getNo_MDB", SQL)
                    Return False
                End If
            Case "PG_SQL"
                ' The PostgreSQL function must return the columns pnonext and pnonextstr. An empty
                ' result is logged and returns False.
                vSQL = "Select * From getnonext( " & QuotStr(psNoCode) & ", " & QuotStr(psNoBy) & " )"
                Rst = pCnt.Execute(vSQL)
                If Rst.EOF Then
                    SQL = bmBase._T("編號程序錯誤") & "-NoCode:" & psNoCode & "/NoBy:" & psNoBy
                    WriteAPLog(My.Application.Info.AssemblyName, "getNo_PGSQL", SQL)
                    Return False
                End If
                piNoNext = Val(Rst.Fields("pnonext").Value & "")
                psNoStr = Rst.Fields("pnonextstr").Value & ""
            Case "MS_SQL"
                If getNoNext(psNoCode, psNoBy, piNoNext, psNoStr, pCnt) = False Then
                    SQL = bmBase._T("編號程序錯誤") & "-NoCode:" & psNoCode & "/NoBy:" & psNoBy
                    WriteAPLog(My.Application.Info.AssemblyName, "getNo_MSSQL", SQL)
                    Return False
                End If
            Case Else
                Return False
        End Select


        Return True
    End Function

    Private Function getNoMDB(psNoCode As String, psNoBy As String, ByRef piNoNext As Long, ByRef psNoStr As String, ByRef pCnt As Connection) As Boolean
        Dim Rst As New Recordset

        vSQL = "Select * From xxNO Where NoCode = " & QuotStr(psNoCode) & "   And NoBy = " & QuotStr(psNoBy)
        Try
            ' The xxNO row is read and rewritten through a dynamic cursor opened with pessimistic
            ' lock type. An open error returns False.
            Rst.Open(vSQL, pCnt, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
        Catch ex As Exception
            Return False
        End Try

        ' The first request for a NoCode/NoBy pair creates the row with NoNext = 2 and hands out
        ' 1. Later requests hand out the stored NoNext and store one more, so a stored 7 returns 7
        ' and leaves 8.
        If Rst.EOF Then
            Rst.AddNew()
            Rst.Fields("NoCode").Value = psNoCode
            Rst.Fields("NoBy").Value = psNoBy
            Rst.Fields("NoNext").Value = 2
            Rst.Fields("FileDate").Value = Now()
            Rst.Fields("UpdDate").Value = Now()
            piNoNext = 1
        Else
            Rst.Fields("UpdDate").Value = Now()
            piNoNext = Val(Rst.Fields("NoNext").Value & "")
            Rst.Fields("NoNext").Value = piNoNext + 1
        End If
        Try
            Rst.Update()
        Catch ex As Exception
            Return False
        End Try
        ' Numbers up to 999 become psNoBy, a hyphen and three digits; larger ones become four
        ' digits without the hyphen. NoBy "PO" with 5 gives "PO-005", and with 1234 gives
        ' "PO1234". Values above 9999 print all their digits.
        If piNoNext > 999 Then
            psNoStr = psNoBy & Format(piNoNext, "0000")
        Else
            psNoStr = psNoBy & Format(piNoNext, "-000")
        End If
        Rst.Close()
        Rst = Nothing

        Return True
    End Function

    Private Function getNoNext(psNoCode As String, psNoBy As String, ByRef piNoNext As Long, ByRef psNoStr As String, ByRef pCnt As Connection) As Boolean
        Dim SP As New ADODB.Command

        Try
            With SP
                .ActiveConnection = pCnt
                .CommandText = "getNoNext"
                .CommandType = CommandTypeEnum.adCmdStoredProc
                ' Refresh loads the procedure's own parameter list, so the positions below follow
                ' its declaration. Items 1 and 2 receive NoCode and NoBy, items 3 and 4 are read
                ' back as the number and the formatted string, and item 0 is not touched.
                .Parameters.Refresh()

                .Parameters.Item(1).Value = psNoCode
                .Parameters.Item(2).Value = psNoBy
                ' No recordset is requested; the results come back only through the output
                ' parameters.
                .Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                psNoStr = .Parameters.Item(4).Value & ""
                piNoNext = Val(.Parameters.Item(3).Value & "")
            End With
            Return True
        Catch ex As Exception
            WriteErr(ex, "bmADBODB.getNoNext")
            Return False
        End Try
    End Function

    '------------------------------------------------
    Public Function SetParamValue(psParamID As String, ByRef psParamValue As String, Optional pCnt As Connection = Nothing) As Boolean
        ' Works as an upsert in two steps: an UPDATE first, then an INSERT when the update touched
        ' no row.
        vSQL = "Update xxPARAM "
        vSQL = vSQL & " Set ParamValue = " & QuotStr(psParamValue) & " , UpdDate = " & gGetDate
        If gDBDscp = "PG_SQL" Then
            vSQL = vSQL & " WHERE upper(ParamID) = " & QuotStr(psParamID.ToUpper)
        Else
            vSQL = vSQL & " WHERE ParamID = " & QuotStr(psParamID)
        End If

        Dim nRecAffect As Integer = 0
        Try
            If pCnt IsNot Nothing Then
                pCnt.Execute(vSQL, nRecAffect)
            Else
                gCnt.Execute(vSQL, nRecAffect)
            End If
        Catch ex As Exception
            ' An UPDATE error is logged and leaves nRecAffect at 0, so the INSERT is still
            ' attempted.
            WriteErr(ex, "bmADBODB.SetParamValue")
        End Try

        If nRecAffect < 1 Then
            ' Exceptions from the INSERT are not caught here and reach the caller. The new row's
            ' FileDate comes from gGetDate.
            vSQL = "INSERT INTO xxPARAM (ParamID, ParamValue, FileDate) " & _
                   " VALUES ( " & QuotStr(psParamID) & " , " & QuotStr(psParamValue) & " , " & gGetDate & ")"
            If pCnt IsNot Nothing Then
                pCnt.Execute(vSQL, nRecAffect)
            Else
                gCnt.Execute(vSQL, nRecAffect)
            End If
            ' False means the INSERT ran but reported no affected row.
            If nRecAffect < 1 Then
                Return False
            End If
        End If
        Return True
    End Function

    Public Function GetParamValue(psParamID As String, ByRef psParamValue As String, Optional pCnt As Connection = Nothing) As Boolean
        Dim Rst As Recordset
        Dim ParamID As String

        ' The ID is trimmed. An ID that is empty after trimming returns False without a query.
        ParamID = psParamID.Trim
        If ParamID = "" Then Return False

        '讀取GP值
        vSQL = "select paramvalue from xxparam "
        If gDBDscp = "PG_SQL" Then
            vSQL = vSQL & " WHERE upper(ParamID) = " & QuotStr(ParamID.ToUpper())
        Else
            vSQL = vSQL & " WHERE ParamID = " & QuotStr(ParamID)
        End If

        Rst = Nothing
        Try
            If pCnt IsNot Nothing Then
                Rst = pCnt.Execute(vSQL)
            Else
                Rst = gCnt.Execute(vSQL)
            End If
        Catch ex As Exception
            WriteErr(ex, "bmADODB.GetParamValue")
            psParamValue = ""
            Return False
        End Try

        ' A missing row, a query error, and a stored empty or NULL value all return False with
        ' psParamValue set to "". False therefore does not tell an absent parameter from a blank
        ' one.
        If Rst.EOF Then
            psParamValue = ""
            Return False
        Else
            psParamValue = Rst.Fields(0).Value & ""
            If psParamValue = "" Then Return False
        End If

        Return True
    End Function

    Public Function ConnectADO(psCntStr As String, ByRef pCnt As Connection, Optional pvTimeOut As Integer = 10) As Object
        ' The Boolean result travels in an Object, and callers compare it with False.
        ConnectADO = False

        ' pCnt is replaced by a new Connection before the attempt, so on failure the caller is
        ' left holding a new, unopened connection. Any connection pCnt referred to before is not
        ' closed here.
        pCnt = New Connection
        DoEvents()

        Dim TimeOut As Integer = pvTimeOut

        Try
            pCnt.ConnectionString = psCntStr
            pCnt.ConnectionTimeout = TimeOut
            ' Client-side cursors are used throughout. Commands always get 30 seconds; pvTimeOut
            ' only limits opening the connection.
            pCnt.CursorLocation = CursorLocationEnum.adUseClient
            pCnt.CommandTimeout = 30
            pCnt.Open("", "", "", ADODB.ConnectOptionEnum.adConnectUnspecified)
            ConnectADO = True
        Catch ex As Exception
            ' Failures are logged through ErrorSave, and the function returns False.
            ErrorSave("ConnectADO")
        End Try
    End Function

    Public Function ConnectADO2(psCntStr As String, ByRef pCnt As Connection, Optional pvTimeOut As Integer = 10) As Boolean
        ConnectADO2 = False

        Dim TimeOut As Integer = pvTimeOut

        '//售後:舊系統與01.Master差異太大AP101下載時間過長..
        '//10秒內無法下載太久..放棄本次下載.....
        Try
            ' The first attempt gets only a 3-second open timeout. If it fails, the same
            ' Connection is tried once more with pvTimeOut (default 10), so the worst case waits
            ' for both.
            pCnt = New Connection
            DoEvents()
            pCnt.ConnectionString = psCntStr
            pCnt.ConnectionTimeout = 3 '//no need so long time connect to local DB.... .... 
            pCnt.CursorLocation = CursorLocationEnum.adUseClient
            pCnt.CommandTimeout = 30
            pCnt.Open("", "", "", ADODB.ConnectOptionEnum.adConnectUnspecified)
            ConnectADO2 = True
        Catch ex As Exception
            ErrorSave("ConnectADO2_1")
            Try
                pCnt.ConnectionTimeout = TimeOut '//恢復....設定....
                pCnt.Open("", "", "", ADODB.ConnectOptionEnum.adConnectUnspecified)
                ConnectADO2 = True
            Catch ex2 As Exception
                ErrorSave("ConnectADO2_2")
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Reads the layout WriteToCSV writes. A "TABLECSV_&lt;table&gt;" line starts a block, the next
    ''' line is its column list, and each further line is a comma-separated VALUES list. Until a
    ''' marker appears, the table name is the file name without extension, so a file with no marker
    ''' loads into that table.
    ''' </summary>
    Public Function LoadTextToDB_ToBeDeleted(psFileName As String, Optional pbClearData As Boolean = True, Optional pCnt As Connection = Nothing) As Boolean
        On Error GoTo L1
        LoadTextToDB_ToBeDeleted = False
        If psFileName = "" Then Exit Function
        If FileExists(psFileName) = False Then Exit Function
        If pCnt Is Nothing Then pCnt = gCnt
        ' Returns False when neither the passed connection nor gCnt exists.
        If pCnt Is Nothing Then Exit Function

        Dim DeclareSQLStr As String = ""
        Dim SQL As String
        Dim DBTableName As String = GetFileNameNoExt(psFileName)
        Dim InputFile As New System.IO.StreamReader(psFileName, System.Text.Encoding.Default)
        Dim TextLine As String = ""
        Dim FieldsList As String = ""
        Dim RecAffected As Integer
        Do Until InputFile.EndOfStream
            '一筆一行資料
            Dim ReadLine As String = InputFile.ReadLine
            '新Table
            If Left(ReadLine.ToUpper, 9) = "TABLECSV_" Then
                ' The marker test ignores case. The table name is everything after the
                ' nine-character prefix, and TextLine is cleared so the next line is read as the
                ' header.
                DBTableName = Mid(ReadLine, 10)
                TextLine = ""
                '判斷為Header
            ElseIf TextLine = "" And DBTableName <> "" Then '第一筆為欄位列表
                ' The first line after a marker, or the file's first line, becomes the column
                ' list.
                TextLine = ReadLine
                '清除舊資料
                If pbClearData = True Then
                    ' With pbClearData, the whole table is emptied as soon as its header is read,
                    ' before any of its rows are inserted.
                    SQL = "delete from " & DBTableName
                    pCnt.Execute(SQL)
                End If
            Else '一般資料
                'DBTableName錯誤為空時繼續抓下一行資料
                If DBTableName = "" Then GoTo NextLine
                'txt file檔數的DB Table是否存在
                If TableExists(pCnt, DBTableName) = False Then
                    ' Table existence is checked for every data line. A missing table blanks
                    ' DBTableName, so the rest of its block is skipped until the next marker.
                    DBTableName = ""
                    GoTo NextLine
                End If
                ' The column list and the values line are pasted unchanged, so each data line must
                ' already be valid SQL literals: quoted strings and bare numbers.
                SQL = "insert into " & DBTableName & " (" & TextLine & ") " _
                    & "values (" & ReadLine & ")"
                pCnt.Execute(SQL, RecAffected)
                ' The first insert that affects no row stops the load and returns False. Rows
                ' inserted before it stay in the table.
                If RecAffected <= 0 Then
                    InputFile.Close()
                    Exit Function
                End If
            End If
NextLine:
        Loop '一直讀到檔案EOF為止
        LoadTextToDB_ToBeDeleted = True

L0:
        On Error Resume Next
        InputFile.Close()
        Exit Function
L1:
        ' Any exception is reported by ErrorProc, and the function returns False after L0 closes
        ' the file.
        ErrorProc("LoadTextToDB")
        GoTo L0
        Resume Next
    End Function

    Public Function DeleteByKey(psTableName As String, psFieldName As String, psKey As String, Optional pCnt As Connection = Nothing) As Boolean
        If pCnt Is Nothing Then pCnt = gCnt
        If pCnt Is Nothing Then Return False
        Dim RecCount As Integer
        ' The key goes through QuotStr, while the table and column names are pasted in as given.
        Dim sSQL As String = "delete from " & psTableName & " where " & psFieldName & "  = " & QuotStr(psKey)
        Try
            pCnt.Execute(sSQL, RecCount)
        Catch ex As Exception
            ' An error is reported by ErrorProc and leaves RecCount at 0, which gives False.
            ErrorProc("DeleteByKey:" & psTableName)
        End Try
        ' True only when at least one row was deleted. A key that matches nothing returns False,
        ' just like a failure.
        If RecCount > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ' x100000-09 xxDeleteRootByRNo
    Public Function DeleteByRNo(psTableName As String, psRNo As String, Optional pCnt As Connection = Nothing) As Boolean
        If pCnt Is Nothing Then pCnt = gCnt
        If pCnt Is Nothing Then Return False
        Dim RecCount As Integer

        ' An empty table name or row number returns False without a query.
        If psTableName = "" Or psRNo = "" Then Return False

        ' The row number is pasted without quotes, so psRNo must be a numeric literal such as
        ' "42".
        Dim sSQL As String = "delete from " & psTableName & " where rno = " & psRNo
        Try
            pCnt.Execute(sSQL, RecCount)
        Catch ex As Exception
            ' The error text reuses the "DeleteByKey:" prefix.
            ErrorProc("DeleteByKey:" & psTableName)
        End Try
        If RecCount > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ' x100000-09 readByRNo
    Public Function GetRecByRNo(psTableName As String, psRNo As String, Optional pCnt As Connection = Nothing) As Recordset
        Dim Rst As Recordset

        If pCnt Is Nothing Then pCnt = gCnt
        If pCnt Is Nothing Then
            Return Nothing
        End If

        ' There is no empty check and no error handling; a failing query throws to the caller.
        ' Nothing is returned only when no connection exists, and the recordset may be empty.
        Dim sSQL As String = "select * from " & psTableName & " where rno = " & psRNo
        Rst = pCnt.Execute(sSQL)

        Return Rst

    End Function

    Public Function WriteToText(psFile As String, pRst As Recordset, Optional pbHead As Boolean = False) As Boolean
        Dim strFields, strLine As String
        Dim Stream As System.IO.StreamWriter
        If pRst Is Nothing OrElse psFile = "" Then
            Return False
        End If
        ' An existing file is deleted first, so the append-mode writer below always starts an
        ' empty file. If the delete fails, it is logged and False is returned.
        If FileExists(psFile) Then
            Try
                My.Computer.FileSystem.DeleteFile(psFile)
            Catch ex As Exception
                WriteLog(bmBase._T("無法刪除檔案") & ":" & psFile)
                Return False
            End Try
        End If

        Stream = New System.IO.StreamWriter(psFile, True, System.Text.Encoding.Default)
        Dim i, j As Integer
        Try
            If pbHead Then
                strFields = ""
                ' The optional header holds the field names in recordset order, separated by
                ' commas.
                For i = 0 To pRst.Fields.Count - 1
                    If i > 0 Then strFields = strFields & ","
                    strFields = strFields & pRst.Fields(i).Name
                Next  '' 儲存欄位順序
                '////Logfile////
                Stream.WriteLine(strFields)
                Stream.Flush()
            End If

            While pRst.EOF = False
                strLine = ""
                For j = 0 To pRst.Fields.Count - 1
                    If j > 0 Then strLine = strLine & ","
                    ' Values are joined with commas without quoting, and a NULL value adds an
                    ' empty string.
                    strLine = strLine & pRst.Fields(j).Value
                Next  '' 儲存此項記錄各欄位內容
                '////Logfile////
                Stream.WriteLine(strLine)
                Stream.Flush()
                ' Reading runs to EOF and leaves the recordset at its end, so a caller reusing it
                ' must move back to the first record.
                pRst.MoveNext()     ''下一筆資料
            End While
        Catch ex As Exception
            ' On error the stream is closed and False is returned. Lines already written stay in
            ' the file.
            WriteErr(ex, "WriteToText", bmBase._T("寫入檔案錯誤") & ":" & psFile)
            Stream.Close()
            Return False
        End Try

        Stream.Close()

        Return True
    End Function

    ' x100000-21a write to CSV with table name, parallel function to loadtextToDB
    Public Function WriteToCSV(psFileName As String, psTableName As String, pRst As Recordset) As Boolean
        Dim ReadLine As String
        Dim Stream As System.IO.StreamWriter

        If psFileName = "" OrElse psTableName = "" Then Return False

        ' An empty recordset returns True and writes nothing, not even the marker, so that table
        ' is simply absent from the file.
        If pRst.EOF Then Return True
        ' The file is opened in append mode, so existing content is kept.
        Stream = New System.IO.StreamWriter(psFileName, True, System.Text.Encoding.Default)
        Dim i, j, FType As Integer
        Try
            ReadLine = "TABLECSV_" & psTableName
            Stream.WriteLine(ReadLine)
            Stream.Flush()

            ReadLine = ""
            For i = 0 To pRst.Fields.Count - 1
                ' The rno column is left out of both the header and the rows, so the file carries
                ' no rno values.
                If pRst.Fields(i).Name.ToLower = "rno" Then Continue For
                If ReadLine <> "" Then ReadLine = ReadLine & ","
                ReadLine = ReadLine & pRst.Fields(i).Name
            Next  '' 儲存欄位順序
            ' //// CSV Header ////
            Stream.WriteLine(ReadLine)
            Stream.Flush()

            While pRst.EOF = False
                ReadLine = ""
                For j = 0 To pRst.Fields.Count - 1
                    If pRst.Fields(j).Name.ToLower = "rno" Then Continue For
                    If ReadLine <> "" Then ReadLine = ReadLine & ","
                    FType = pRst.Fields(j).Type
                    ' Integer, unsigned, currency, decimal, numeric and floating types are written
                    ' bare. Every other type, dates and text included, goes through QuotStr. The
                    ' numeric branches all do the same thing.
                    Select Case FType
                        Case 3, 20 'adInteger, adBigInt
                            ReadLine = ReadLine & pRst.Fields(j).Value
                        Case 2, 16 'adSmallInt, adTinyInt
                            ReadLine = ReadLine & pRst.Fields(j).Value
                        Case 17, 18, 21, 19 'adUnsignedTinyInt, adUnsignedSmallInt, adUnsignedBigInt, adUnsignedInt
                            ReadLine = ReadLine & pRst.Fields(j).Value
                        Case 6, 14, 131 'adCurrency, adDecimal, adNumeric
                            ReadLine = ReadLine & pRst.Fields(j).Value
                        Case 4, 5 'adSingle, adDouble
                            ReadLine = ReadLine & pRst.Fields(j).Value
                        Case Else
                            ReadLine = ReadLine & QuotStr(pRst.Fields(j).Value)
                    End Select
                Next  '' 儲存此項記錄各欄位內容
                '////Logfile////
                Stream.WriteLine(ReadLine)
                Stream.Flush()
                pRst.MoveNext()     ''下一筆資料
            End While

            '/// 關檔 ///
            Stream.Close()
        Catch ex As Exception
            WriteErr(ex, "WriteToCSV", bmBase._T("寫入檔案錯誤") & ":" & psFileName)
            Stream.Close()
            Return False
        End Try

        Return True
    End Function

    Public Sub SetDBType(Optional psCntStr As String = "")
        Dim sCntStr As String
        Dim DBProvider As String = ""
        ' With no argument, the type comes from the open gCnt. PostgreSQL and SQLite3 are
        ' recognised in its connection string; otherwise the provider name is cut to seven
        ' upper-case characters. For example, "SQLOLEDB.1" becomes "SQLOLED",
        ' "Microsoft.Jet.OLEDB.4.0" becomes "MICROSO" and "MSDASQL.1" becomes "MSDASQL", which is
        ' why the cases below use those forms.
        If psCntStr = "" Then
            DBProvider = gCnt.Provider
            sCntStr = gCnt.ConnectionString
            ' InStr(...) > 1 accepts only a match that starts after the first character, and under
            ' Option Compare Text it ignores case.
            If InStr(1, sCntStr, "PostgreSQL") > 1 Then
                DBProvider = "POSTGRE"
            ElseIf InStr(1, sCntStr, "SQLite3") > 1 Then
                DBProvider = "SQLITE3"
            Else
                DBProvider = UCase(Left(DBProvider, 7))
            End If
        Else
            ' With an argument, the string alone decides. A string matching none of these leaves
            ' DBProvider empty and ends in Case Else, which gives "SQL_DB" with SQL Server syntax.
            ' "MSDASQL" can only come from the provider path above.
            If InStr(1, psCntStr, "PostgreSQL") > 1 Then
                DBProvider = "POSTGRE"
            ElseIf InStr(1, psCntStr, "SQLite3") > 1 Then
                DBProvider = "SQLITE3"
            ElseIf InStr(1, psCntStr, "SQLOLEDB") > 1 Then
                DBProvider = "SQLOLEDB"
            ElseIf InStr(1, psCntStr, "Microsoft.Jet") > 1 Then
                DBProvider = "MICROSO"
            ElseIf InStr(1, psCntStr, "MSDAORA") > 1 Then
                DBProvider = "MSDAORA"
            End If
        End If
        ' Each case sets the same five globals. The SQL text built elsewhere in this module takes
        ' its date expression, new-row query and database branching from them.
        Select Case DBProvider
            Case "SQLITE3"
                gGetDate = "strftime('%Y-%m-%d %H:%M:%S' , 'now', 'localtime')"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT last_insert_rowid() AS NewRNo "
                gDBDscp = "SQLITE" '資料庫描述
            Case "SQLOLEDB", "SQLOLED"
                gGetDate = "getDate()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "MS_SQL" '資料庫描述
            Case "MSDAORA"
                gGetDate = "SYSDATE"
                gWildCard = "%"
                gQuotDateChar = "TO_DATE"
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "ORACLE" '資料庫描述
            Case "MSDASQL"
                gGetDate = "now()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT lastval() AS NewRNo "
                gDBDscp = "PG_SQL" '資料庫描述
            Case "MICROSO"
                gGetDate = "now()"
                gWildCard = "%"
                gQuotDateChar = "#"
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "ACCESS" '資料庫描述
            Case "POSTGRE" 'OLEDB.
                gGetDate = "now()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT lastval() AS NewRNo "
                gDBDscp = "PG_SQL" '資料庫描述
                ' x100000-08
            Case Else
                gGetDate = "getDate()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "SQL_DB" '資料庫描述
        End Select

    End Sub

    Public Sub WriteAPLog(psProgID As String, psActionIDRemark As String, psLogMsg As String, Optional ByRef pCnt As Connection = Nothing)
        Dim ActionID, LogMsg As String
        Try
            ' ActionID holds today's date as yyyyMMdd, and the second argument is stored in
            ' Remark. If formatting fails, the literal "YYYYMMDD" is stored instead.
            ActionID = FormatFS(Date.Today, "yyyyMMdd")
        Catch ex As Exception
            ActionID = "YYYYMMDD"
        End Try
        ' CR and LF characters are removed so the message is stored on one line.
        LogMsg = Replace(psLogMsg, Chr(13), "")
        LogMsg = Replace(LogMsg, Chr(10), "")
        vSQL = "INSERT INTO xxAPLOG (  " & _
                                  "UserID, " & _
                                  " LoginWS, " & _
                                  " ProgID, " & _
                                  " ActionID, " & _
                                  " LogMsg, " & _
                                  " Remark, " & _
                                  " FileDate  ) VALUES ( " & _
                                 QuotStr(gUserID) & ", " & _
                                 QuotStr(My.Computer.Name) & ", " & _
                                 QuotStr(psProgID) & ", " & _
                                 QuotStr(ActionID) & ", " & _
                                 QuotStr(LogMsg) & ", " & _
                                 QuotStr(psActionIDRemark) & ", " & _
                                 gGetDate & ") "
        ' A failed insert is handed to WriteErr and never thrown, so a log call cannot break its
        ' caller.
        Try
            If pCnt IsNot Nothing Then
                pCnt.Execute(vSQL)
            Else
                gCnt.Execute(vSQL)
            End If
        Catch ex As Exception
            WriteErr(ex, "bmADODB.WriteAPLog")
        End Try
    End Sub

    ''' <summary>
    ''' Same insert as the overload above, but ActionID and Remark both come from the caller. This
    ''' overload is chosen when a fourth string is passed.
    ''' </summary>
    Public Sub WriteAPLog(psProgID As String, psActionID As String, psLogMsg As String, psRemark As String, Optional ByRef pCnt As Connection = Nothing)
        Dim LogMsg As String
        LogMsg = Replace(psLogMsg, Chr(13), "")
        LogMsg = Replace(LogMsg, Chr(10), "")
        vSQL = "INSERT INTO xxAPLOG (  " & _
                                  "UserID, " & _
                                  " LoginWS, " & _
                                  " ProgID, " & _
                                  " ActionID, " & _
                                  " LogMsg, " & _
                                  " Remark, " & _
                                  " FileDate  ) VALUES ( " & _
                                 QuotStr(gUserID) & ", " & _
                                 QuotStr(My.Computer.Name) & ", " & _
                                 QuotStr(psProgID) & ", " & _
                                 QuotStr(psActionID) & ", " & _
                                 QuotStr(LogMsg) & ", " & _
                                 QuotStr(psRemark) & ", " & _
                                 gGetDate & ") "
        Try
            If pCnt IsNot Nothing Then
                pCnt.Execute(vSQL)
            Else
                gCnt.Execute(vSQL)
            End If
        Catch ex As Exception
            WriteErr(ex, "bmADODB.WriteAPLog2")
        End Try
    End Sub

    ' *********************************************************************************
    ' 傳入訊息代碼取得對應之訊息內容
    '    傳入訊息代碼PsMsgID, 再傳入PS1(變數1),PS2(變數2),PS3(變數3) 
    '    變數以%%1,%%2,%%3表示
    ' *********************************************************************************
    '
    Dim spGetMsg As ADODB.Command
    ''' <summary>
    ''' InitMsgDB prepares spGetMsg and rsMsg. Until it succeeds, spGetMsg is Nothing and IDMsg just
    ''' returns the message ID it was given.
    ''' </summary>
    Dim rsMsg As Recordset

    Public Function IDMsg(psMsgID As String, Optional ps1 As String = "", Optional ps2 As String = "", Optional ps3 As String = "") As String


        If spGetMsg Is Nothing Then
            Return psMsgID
        End If

        ' The ID fills the command's single "?" parameter, declared in InitMsgDB as a 30-character
        ' adVarChar.
        spGetMsg.Parameters(0).Value = psMsgID
        rsMsg = spGetMsg.Execute()
        ' An unknown ID is returned unchanged as the message text.
        If rsMsg.EOF Then
            Return psMsgID
        End If

        Dim Msg As Object = rsMsg.Fields("MsgText").Value & ""

        ' Placeholders are filled in order, and filling stops at the first empty argument. With
        ' text "%%1 of %%2", ps1 "3" and ps2 "", the result is "3 of %%2", and ps3 is ignored even
        ' if given. Each Replace changes every occurrence.
        If ps1 = "" Then
            Return Msg
        Else
            Msg = Replace(Msg, "%%1", ps1, 1, -1, CompareMethod.Text)
        End If
        If ps2 = "" Then
            Return Msg
        Else
            Msg = Replace(Msg, "%%2", ps2, 1, -1, CompareMethod.Text)
        End If
        If ps3 = "" Then
            Return Msg
        Else
            Msg = Replace(Msg, "%%3", ps3, 1, -1, CompareMethod.Text)
        End If

        Return Msg
    End Function

    ' 由idMENU程式
    ' valid 連線致資料庫
    '     1. GrpID,UserID,GCNTMENU, 是否正確
    '     2. 程式編號是否存在:ID_Right
    '     3. 程式執行權限: AFlag, RFlag, DFlag, UFlag,....
    Public Function InitGCNT(Optional ByVal psAPID As String = "") As Boolean
        Dim APID As String
        '//必須拆分成 APID / Server名稱或 IP, DBNM, DBPassword
        '// 讀取 APID中之DBNM, DBPassword
        If CheckIDE() Then
            ' In the IDE, the connection string comes from the INI file, gAPID is fixed to "AP7",
            ' and no password is appended.
            gDS = getIni(gINIFile, "PARAM", "GCNT")
            gIDMENUCNTSTR = getIni("PARAM", "GCNTMENU")
            gCntStr = gDS
            gAPID = "AP7"
            WriteLog("APID:" & gAPID)
            ' A failed connection shows a message, and End stops the whole application. Callers
            ' therefore never see False from either branch.
            If ConnectADO(gDS, gCnt) = False Then
                MsgBox(bmBase._T("連線失敗!") & vbCrLf & gDS)
                End
            End If
            SetDBType(gCntStr)
            InitGCNT = True

            InitGCNT = True
        Else
            gIDMENUCNTSTR = GetSetting("SYS", "ID", "IDMENUCNTSTR", "")
            '密碼加密存到註冊表中，在下面讀取的時候再解密，加密解密資料庫密碼也要用到這段方法
            If psAPID = "" Then
                ' The registry APID is used only when no APID is passed in.
                APID = GetSetting("SYS", "ID", "APID", "")
                gAPID = APID
            Else
                APID = psAPID
                gAPID = psAPID
            End If
            ' AP7才使用 gDBPwd
            '取連線參數
            Dim ErrMsg As String = ""
            gDS = GetSetting("ID_KIT", "ADOCntStr", APID, "")
            gDBPwd = GetSetting("ID_KIT", "DBPWD", APID, "")
            ' The stored password goes through Encrypt before it is appended below.
            gDBPwd = Encrypt(gDBPwd, "ID_KIT") ''解密資料庫密碼
            If gDS = "" Then
                ErrMsg = bmBase._T("未設定連線字串!") & vbCrLf & bmBase._T("請系統管理人員檢查主選單系統設定")
                MsgBox(ErrMsg)
                End
            End If
            ' A password clause is added only when the string has none. Strings containing ".Jet."
            ' get "Jet OLEDB:Database Password", and all others get "Password".
            If InStr(1, gDS, "Password=") < 1 Then
                If InStr(1, gDS, ".Jet.") > 1 Then
                    gDS = gDS & ";Jet OLEDB:Database Password=" & gDBPwd & ";"
                Else
                    gDS = gDS & ";Password=" & gDBPwd & ";"
                End If
            End If
            gCntStr = gDS
            WriteLog("APID:" & gAPID)
            If ConnectADO(gCntStr, gCnt) = False Then
                ' The password is replaced by "****" in the message shown to the user.
                ErrMsg = bmBase._T("連線失敗!") & vbCrLf & Replace(gDS, gDBPwd, "****") & vbCrLf
                MsgBox(ErrMsg)
                End
            Else
                ' SetDBType runs only after a successful connect, so gDBDscp always matches the
                ' open connection.
                SetDBType(gCntStr)
            End If
            InitGCNT = True
        End If

    End Function

    Public Function InitINIgCNT() As Object
        gDS = getIni(gINIFile, "PARAM", "GCNT")

        Dim ErrMsg As String = ""
        ' For SQL Server OLE DB strings without a password, the user is prompted, and the typed
        ' text is appended as the Password clause.
        If InStr(1, gDS, "SQLOLE") > 1 AndAlso InStr(1, gDS, "Password=") < 1 Then
            gDBPwd = InputBox(gDS, bmBase._T("資料庫連線密碼"), "xxxx")
            gDS = gDS & ";Password=" & gDBPwd & ";"
        End If

        ' Unlike InitGCNT, a failure here returns False instead of ending the program, and the
        ' message names the INI file to check.
        If ConnectADO(gDS, gCnt) = False Then
            ErrMsg = bmBase._T("連線失敗!") & vbCrLf & gDS & vbCrLf & bmBase._T("請檢查GCNT設定:") & gINIFile
            MsgBox(ErrMsg)
            Return False
        Else
            SetDBType(gDS)
            Return True
        End If
    End Function

    Public Function InitMsgDB() As Boolean
        On Error GoTo L1
        Dim cntMsg As Connection
        Dim ErrMsg As String = ""
        Dim CntStr As String
        InitMsgDB = False

        Dim fn As String = gWorkDir & "\IDMSG.MDB"
        ' If the message file is missing from gWorkDir, it is copied from the application folder.
        ' If it is still missing, False is returned and spGetMsg stays Nothing, so IDMsg keeps
        ' returning bare IDs.
        If FileExists(fn) = False Then
            ErrMsg = bmBase._T("無法開啟訊息檔") & ":" & fn
            WriteLog(ErrMsg)
            If FileExists(App.Path & "\IDMSG.MDB") = True Then
                System.IO.File.Copy(App.Path & "\IDMSG.MDB", fn)
            End If
            If FileExists(fn) = False Then
                GoTo L0
            End If
        End If
        WriteLog(bmBase._T("訊息檔:") & fn)
        cntMsg = New ADODB.Connection
        CntStr = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                      "data source=" & fn & ";"
        ' cntMsg is local, but spGetMsg keeps it as its ActiveConnection, so the message database
        ' stays open after this function ends.
        cntMsg.Open(CntStr)

        spGetMsg = New ADODB.Command
        With spGetMsg
            .ActiveConnection = cntMsg
            .CommandText = "Select * From Msg Where MsgID = ?"
            .CommandTimeout = 5
            ' One 30-character adVarChar input parameter, which IDMsg fills by position with the
            ' message ID.
            .Parameters.Append(.CreateParameter("a", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 30))
        End With
        rsMsg = New ADODB.Recordset
        InitMsgDB = True
L0:
        On Error Resume Next
        Exit Function
L1:
        ' Errors are logged through ErrorSave, and the function returns False.
        ErrorSave("InitMsgDB")
        GoTo L0
        Resume Next
    End Function

    ' idMENU call this, check right of ID_Right and launch ID01xxx.... by running program and check right,
    ' idMENU用以檢查權限, 再呼叫程式後, 此程式檢查權限
    Public Structure GrpUserRight
        ''' <summary>
        ''' One ID_Right row as SetRight reads it. Each flag holds the raw text of its column.
        ''' </summary>
        Dim GrpID As String
        Dim UserID As String
        Dim ProgID As String
        Dim RFlag As String
        Dim AFlag As String
        Dim DFlag As String
        Dim UFlag As String
        Dim QFlag As String
        Dim PFlag As String
    End Structure

    Public Function SetRight(ByVal psProgID As String, ByRef psRetMsg As String, Optional pForm As System.Windows.Forms.Form = Nothing) As Boolean
        Dim R As GrpUserRight
        On Error GoTo L1
        Dim IDCnt As Connection
        Dim Rst As Recordset
        Dim RightProgID As String
        Dim SQLStr As String
        Dim FName As String
        Dim FName2 As String = ""
        Dim FBar As String = ""
        ' This local vSQL hides the module-level one, so the queries here do not overwrite the
        ' shared vSQL.
        Dim vSQL As Object
        IDCnt = Nothing
        psRetMsg = ""

        If CheckIDE() Then
            ' In the IDE the rights check is skipped. The IDKIT identity is set, which ChkRight
            ' later treats as having every right, and the flag globals are left as they were.
            gAPID = "APID"
            gGrpID = "IDKIT"
            gUserID = "IDKIT"
            gIDMENUCNTSTR = getIni("PARAM", "GCNTMENU")
            Return True
        End If

        ' The identity, menu title and menu connection string are all read from the registry under
        ' SYS\ID.
        gIDMENUTitle = GetSetting("SYS", "ID", "IDMENUTITLE", "")
        gIDMENUCNTSTR = GetSetting("SYS", "ID", "IDMENUCNTSTR", "")
        Dim APID2 As Object = GetSetting("SYS", "ID", "APID", "")
        gGrpID = GetSetting("SYS", "ID", "GrpID", "")
        gUserID = GetSetting("SYS", "ID", "UserID", "")
        If gUserID = "" Then
            psRetMsg = "No UserID!"
            Return False
        End If
        If gIDMENUCNTSTR = "" Then
            psRetMsg = "No IDMENUCNTSTR!"
            Return False
        Else
            ' 2003/08/25 表單清除
            ' 2003/03/13 改程式判斷方式
            SaveSetting("SYS", "ID", "GrpID", "")
            ' GrpID and UserID are blanked right after being read, so they serve a single launch.
            ' A second call in the same run finds no UserID and returns False unless the registry
            ' is written again.
            SaveSetting("SYS", "ID", "UserID", "")
        End If

        SQLStr = ""

        ' The menu database gets its own connection, which each return path below closes.
        If ConnectADO(gIDMENUCNTSTR, IDCnt) = False Then
            psRetMsg = "Connect_IDMENU_Fail:" & gIDMENUCNTSTR
            Return False
        End If

        ' -------------------001 讀取User ----------------------------------------
        vSQL = "Select * from ID_User " & _
        " Where UserID = " & QuotStr(gUserID)
        Rst = IDCnt.Execute(vSQL)

        If Rst.EOF Then
            psRetMsg = "ErrorNoUserRec:" & gUserID
            IDCnt.Close()
            Return False
        End If
        ' The user's stored password is kept in gUserPwd.
        gUserPwd = Rst.Fields("UserPwd").Value & ""
        ' -------------------002 檢查權限
        FName = GetFileNameNoExt(psProgID)
        ' The right ID is derived from the program file name's first three characters. "APSENDHQ"
        ' and "AP402" have fixed IDs; other names combine a fixed prefix with trailing characters
        ' taken through RightFS.
        Select Case LeftFS(FName, 3)
            Case "APS" ' AP7
                If UCase(FName) = "APSENDHQ" Then
                    RightProgID = "BKSendBHQ"
                Else
                    RightProgID = "ID01" & RightFS(FName, 2)
                End If
            Case "APV" ' AP8
                RightProgID = "VIP" & RightFS(FName, 3)
            Case "AP6"
                RightProgID = "BHQ0" & RightFS(FName, 3)
            Case Else
                If FName = "AP402" Then
                    RightProgID = "BKPO"
                Else
                    RightProgID = "BK0" & RightFS(FName, 3) ' AP1~6: BK010~BK062
                End If
        End Select
        vSQL = "Select * from ID_Right " & _
               " Where GrpID = " & QuotStr(gGrpID) & " And ProgID = " & QuotStr(RightProgID)
        Rst = IDCnt.Execute(vSQL)
        WriteLog(vSQL)
        ' If no row exists for the derived ID, the file name itself is tried as the ProgID.
        If Rst.EOF Then
            vSQL = "Select * from ID_Right " & _
                   " Where GrpID = " & QuotStr(gGrpID) & " And ProgID = " & QuotStr(FName)
            Rst = IDCnt.Execute(vSQL)
            WriteLog("使用AP7系統ID讀取權限")
        End If
        If Rst.EOF Then
            psRetMsg = "ErrorNoRightRec:" & gGrpID & "-" & FName
            IDCnt.Close()
            Return False
        End If
        '
        With R
            .RFlag = Rst.Fields("RFlag").Value & ""
            ' Only "N" denies running, in either case under Option Compare Text. Any other RFlag
            ' value, empty included, allows it.
            If .RFlag = "N" Then
                psRetMsg = "ErrorNoRunRight"
                IDCnt.Close()
                Return False
            End If
            .AFlag = Rst.Fields("AFlag").Value & ""
            .DFlag = Rst.Fields("DFlag").Value & ""
            .UFlag = Rst.Fields("UFlag").Value & ""
            .QFlag = Rst.Fields("QFlag").Value & ""
            .PFlag = Rst.Fields("PFlag").Value & ""
        End With

        ' The flags are published to the module globals. RFlag is checked but not kept.
        gAFlag = R.AFlag
        gDFlag = R.DFlag
        gUFlag = R.UFlag
        gQFlag = R.QFlag
        gPFlag = R.PFlag
        WriteLog("SetRight:" & gAFlag & "/" & gDFlag & "/" & gUFlag & "/" & gQFlag)
        IDCnt.Close()
        Return True

L0:
        On Error Resume Next
        IDCnt.Close()
        IDCnt = Nothing
        Exit Function
L1:
        ' Any error is reported by ErrorProc, the connection is closed in L0, and the function
        ' returns False.
        ErrorProc("SetRight")
        GoTo L0
        Resume Next
    End Function

    Public Function UpdUserPwd(pvPWD, pvUserID) As Boolean
        Dim sql, nUserPWD As Object
        Dim DBTableName As Object = "ID_User"
        ' - Encrypt Password
        nUserPWD = IDCryptB(pvPWD)
        ' The password is transformed by IDCryptB before being stored, and PwdUpdDate takes the
        ' database time from gGetDate. The update always runs on gCnt.
        sql = "UPDATE " & DBTableName & " SET UserPwd = " & QuotStr(nUserPWD) _
                & " , PwdUpdDate = " & gGetDate _
                & " WHERE UserID = " & QuotStr(pvUserID)
        Try
            gCnt.Execute(sql)
            ' True means the statement ran, not that a user row matched.
            Return True
        Catch ex As Exception
            WriteErr(ex, "bmADODB.UpdUserPwd")
            Return False
        End Try
    End Function

    ' x100000-17 Save Recordset to CSV....
    Public Function SaveRST2CSV(pRST As ADODB.Recordset, psFileName As String, Optional ByVal pbAppendMode As Boolean = False) As Boolean
        ' An empty recordset returns False, and the file is not touched.
        If pRST.EOF Then
            Return False
        End If

        Dim Stream As System.IO.StreamWriter = Nothing
        Try
            ' pbAppendMode False overwrites the file. True adds the new header and rows after the
            ' existing content.
            Stream = New System.IO.StreamWriter(psFileName, pbAppendMode, System.Text.Encoding.Default)
            Dim i As Object = 0
            Dim j As Object = 0
            Dim StrLine As String = ""
            Dim Value, FType As Object
            Dim IDStartCol As Integer = 0
            ' Only a first column named RNO, in any case, is skipped. An rno column in any other
            ' position is written.
            If UCase(pRST.Fields(0).Name) = "RNO" Then
                IDStartCol = 1
            Else
                IDStartCol = 0
            End If

            'Write Header
            For j = IDStartCol To pRST.Fields.Count - 1
                If j = IDStartCol Then
                    StrLine = pRST.Fields(j).Name & ""
                Else
                    StrLine = StrLine & "," & pRST.Fields(j).Name & ""
                End If

            Next  '' 儲存欄位順序
            '////Logfile////
            Stream.WriteLine(StrLine)

            'Write data
            While pRST.EOF = False
                i = i + 1
                'Write Record
                For j = IDStartCol To pRST.Fields.Count - 1
                    Value = pRST.Fields(j).Value & ""
                    FType = pRST.Fields(j).Type
                    Select Case FType
                        'adBSTR, adChar, adLongVarChar, adLongVarWChar
                        Case DataTypeEnum.adBSTR, DataTypeEnum.adChar, DataTypeEnum.adLongVarChar, DataTypeEnum.adLongVarWChar
                            ' Text types are quoted through QuotStr, so a NULL text value is
                            ' written as a quoted empty string.
                            Value = QuotStr(Value)
                        'adVarChar, adVarWChar, adWChar
                        Case DataTypeEnum.adVarChar, DataTypeEnum.adVarWChar, DataTypeEnum.adWChar
                            Value = QuotStr(Value)
                        'adDate, adDBDate, adDBTimeStamp, adDBTime
                        Case DataTypeEnum.adDate, DataTypeEnum.adDBDate, DataTypeEnum.adDBTimeStamp, DataTypeEnum.adDBTime
                            ' A NULL date becomes the bare word NULL. Any other date is formatted
                            ' with the pattern yyyy/MM/dd HH:mm:ss and then quoted.
                            If Value = "" Then
                                Value = "NULL"
                            Else
                                Value = QuotStr(Format(Value, "yyyy/MM/dd HH:mm:ss"))
                            End If
                        'adInteger, adBigInt, adCurrency, adDecimal, adNumeric
                        Case DataTypeEnum.adInteger, DataTypeEnum.adBigInt, DataTypeEnum.adCurrency, DataTypeEnum.adDecimal, DataTypeEnum.adNumeric
                            ' Numeric types go through Val, so a NULL number is written as 0 and
                            ' "12.50" as 12.5. Types not listed, such as booleans, are written as
                            ' text without quotes.
                            Value = Val(Value)
                        'adSingle, adDouble, adSmallInt, adTinyInt
                        Case DataTypeEnum.adSingle, DataTypeEnum.adDouble, DataTypeEnum.adSmallInt, DataTypeEnum.adTinyInt
                            Value = Val(Value)
                        Case DataTypeEnum.adUnsignedBigInt, DataTypeEnum.adUnsignedInt
                            Value = Val(Value)
                        Case DataTypeEnum.adUnsignedTinyInt, DataTypeEnum.adUnsignedSmallInt
                            Value = Val(Value)
                    End Select
                    If j = IDStartCol Then
                        StrLine = Value & ""
                    Else
                        StrLine = StrLine & "," & Value & ""
                    End If
                Next  '' 儲存此項記錄各欄位內容
                '////Logfile////
                Stream.WriteLine(StrLine)
                pRST.MoveNext()     ''下一筆資料
            End While

            '/// 關檔 ///
            Stream.Close()
            Return True
        Catch ex As Exception
            ' Errors are shown in a message box, the stream is closed if it was opened, and False
            ' is returned.
            MsgBox("Error:" & ex.Message)
            If Stream IsNot Nothing Then
                Stream.Close()
            End If
            Return False
        End Try

    End Function

    ' x100000-21c
    Public Function LoadText2DB(psFileName As String, psTable As String, ByRef pCnt As ADODB.Connection, ByRef pvRecCount As Integer, ByRef pvErrCount As Integer) As Boolean
        Dim Stream As System.IO.StreamReader = Nothing
        pvErrCount = 0
        pvRecCount = 0
        Dim HeadCols As Object = Nothing
        Dim DataCols As Object = Nothing
        Dim j As Integer = 0
        Dim TableName As String = psTable
        Dim StrFields As String = ""
        Dim StrVal As String = ""
        Dim ReadLine As String = ""

        If My.Computer.FileSystem.FileExists(psFileName) = False Then Return False

        Try
            Stream = New System.IO.StreamReader(psFileName, System.Text.Encoding.Default)
            '/// 第1行 欄位名稱 ///
            ReadLine = Stream.ReadLine()
            ' The header is split on commas, and each name is passed through UnQuot.
            HeadCols = Split(ReadLine, ",")
            For j = 0 To UBound(HeadCols)
                If j = 0 Then
                    StrFields = UnQuot(HeadCols(0))
                Else
                    StrFields = StrFields & "," & UnQuot(HeadCols(j))
                End If
            Next
            '
            Dim ErrMsg As String = ""
            While Stream.EndOfStream = False
                pvRecCount = pvRecCount + 1
                ReadLine = Stream.ReadLine()
                DataCols = Split(ReadLine, ",")
                ' Lines are split on every comma without regard to quotes. A line whose piece
                ' count differs from the header's is logged, counted as an error and not inserted.
                If UBound(DataCols) <> UBound(HeadCols) Then
                    ErrMsg = bmBase._T("行號:") & CStr(pvRecCount) & bmBase._T("欄位數不符,") & ReadLine
                    WriteLog(ErrMsg)
                    pvErrCount = pvErrCount + 1
                Else
                    For j = 0 To UBound(DataCols)
                        '如果資料為Null
                        If Len(DataCols(j)) < 1 Then
                            ' An empty piece becomes the literal NULL.
                            DataCols(j) = "NULL"
                        End If

                        '如果資料的開頭為時間,則取代時間char為XXDB中的Char
                        If Left(DataCols(j), 1) = "#" Then
                            ' In a piece starting with "#", every "#" becomes a single quote, so
                            ' an Access-style #date# literal becomes a quoted string.
                            DataCols(j) = Replace(DataCols(j), "#", "'")
                        End If

                        '如果AP為ACCESS時,則把時間的欄位內容由字串轉為Datetime格式
                        If gDBDscp = "ACCESS" Then
                            If Len(DataCols(j)) = 12 Or Len(DataCols(j)) = 21 Then
                            End If
                        End If

                        If j = 0 Then
                            StrVal = DataCols(0)
                        Else
                            StrVal = StrVal & "," & DataCols(j)
                        End If
                    Next

                    ' For example, header Code,Dscp and the line 'A1','Apple' give INSERT INTO T (
                    ' Code,Dscp ) Values ( 'A1','Apple' ).
                    vSQL = "INSERT INTO " & TableName & " ( " & StrFields & " )  Values ( " & StrVal & " ) "

                    '寫入DB
                    Try
                        ' Each row is executed on its own. A failed insert logs the line, the SQL
                        ' and the error message, is counted, and loading continues with the next
                        ' line.
                        pCnt.Execute(vSQL)
                    Catch ex As Exception
                        WriteLog(ReadLine)
                        WriteLog(vSQL)
                        If ex.Message <> "" Then WriteLog(ex.Message)
                        pvErrCount = pvErrCount + 1
                    End Try
                End If '欄位數相同
            End While '沒有到檔案的最未
            Stream.Close()

            Return True
        Catch ex As Exception
            ' An error reading the file ends the load and returns False. The counters keep what
            ' was processed up to that point.
            WriteErr(ex, "bmADODB.LoadText2DB")
            If Stream IsNot Nothing Then Stream.Close()
            Return False
        End Try
    End Function

End Module
