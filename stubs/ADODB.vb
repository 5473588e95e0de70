' Stand-in for ADODB (Microsoft ActiveX Data Objects, a Windows COM library): the members LorraTix calls on
' Connection, Recordset, Fields, Field, Command and Parameters, with ADO's enum numbers, handed on to Npgsql
' (PostgreSQL). Every Execute reads all rows at once, so a Recordset is a client-side, fully buffered one.
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace Global.ADODB

    Public Enum CursorLocationEnum
        adUseClient = 3
    End Enum

    Public Enum CursorTypeEnum
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum CommandTypeEnum
        adCmdText = 1
        adCmdStoredProc = 4
    End Enum

    Public Enum ExecuteOptionEnum
        adExecuteNoRecords = 128
    End Enum

    Public Enum ConnectOptionEnum
        adConnectUnspecified = -1
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Enum DataTypeEnum
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adCurrency = 6
        adDate = 7
        adBSTR = 8
        adBoolean = 11
        adDecimal = 14
        adTinyInt = 16
        adUnsignedTinyInt = 17
        adUnsignedSmallInt = 18
        adUnsignedInt = 19
        adBigInt = 20
        adUnsignedBigInt = 21
        adFileTime = 64
        adChar = 129
        adWChar = 130
        adNumeric = 131
        adDBDate = 133
        adDBTime = 134
        adDBTimeStamp = 135
        adVarNumeric = 139
        adVarChar = 200
        adLongVarChar = 201
        adVarWChar = 202
        adLongVarWChar = 203
    End Enum

    Public Class Connection
        Private _cn As NpgsqlConnection
        Private _tx As NpgsqlTransaction

        ' ADO style: "Provider=PostgreSQL OLE DB Provider;Data Source=host;Location=db;User ID=u;Password=p".
        Public Property ConnectionString As String = ""
        Public Property ConnectionTimeout As Integer = 15
        Public Property CommandTimeout As Integer = 30
        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseClient

        Public ReadOnly Property State As ObjectStateEnum
            Get
                If _cn IsNot Nothing AndAlso _cn.State = ConnectionState.Open Then Return ObjectStateEnum.adStateOpen
                Return ObjectStateEnum.adStateClosed
            End Get
        End Property

        Public ReadOnly Property Provider As String
            Get
                Return Part("Provider")
            End Get
        End Property

        ' The value of the first of these keys in ConnectionString, "" when none is there.
        Private Function Part(ParamArray keys() As String) As String
            For Each kv In ConnectionString.Split(";"c)
                Dim i = kv.IndexOf("="c)
                If i > 0 AndAlso keys.Contains(kv.Substring(0, i).Trim(), StringComparer.OrdinalIgnoreCase) Then Return kv.Substring(i + 1).Trim()
            Next
            Return ""
        End Function

        ' cs "" keeps ConnectionString; the same object may be opened again after a failure or a Close.
        Public Sub Open(Optional cs As String = "", Optional UserID As String = "", Optional Password As String = "", Optional Options As Integer = -1)
            If cs <> "" Then ConnectionString = cs
            ' An Open on a Connection that is already open closes it and reconnects here, whereas
            ' ADO raises an error when Open is called on an open object.
            Close()
            If Provider <> "" AndAlso InStr(Provider, "PostgreSQL", CompareMethod.Text) = 0 AndAlso InStr(Provider, "MSDASQL", CompareMethod.Text) = 0 Then
                Throw New NotSupportedException("The ADODB stand-in opens PostgreSQL only, not Provider=" & Provider)
            End If
            Dim b As New NpgsqlConnectionStringBuilder With {
                .Host = Part("Data Source", "Server", "Host"), .Database = Part("Location", "Initial Catalog", "Database"),
                .Username = If(UserID <> "", UserID, Part("User ID", "UID")), .Password = If(Password <> "", Password, Part("Password", "PWD")),
                .Timeout = ConnectionTimeout}
            If Part("Port") <> "" Then b.Port = CInt(Part("Port"))
            _cn = New NpgsqlConnection(b.ConnectionString)
            _cn.Open()
        End Sub

        Public Sub Close()
            If _cn Is Nothing Then Return
            ' ADO raises an error when a Connection with a pending transaction is closed, and also
            ' when Close is called on a Connection that is already closed; this stub does neither.
            _cn.Dispose()   ' rolls back an open transaction
            _cn = Nothing
            _tx = Nothing
        End Sub

        Public Sub BeginTrans()
            _tx = _cn.BeginTransaction()
        End Sub

        Public Sub CommitTrans()
            If _tx Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
            _tx.Commit()
            _tx = Nothing
        End Sub

        Public Sub RollbackTrans()
            If _tx Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
            _tx.Rollback()
            _tx = Nothing
        End Sub

        ' RecordsAffected gets the rows inserted, updated or deleted (-1 for a plain SELECT). Statements
        ' may be joined with ";": all run, and the first result that has columns is returned.
        Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = -1) As Recordset
            Dim rs As New Recordset
            Run(CommandText, Nothing, RecordsAffected, rs, CommandTimeout)
            Return rs
        End Function

        ' Runs sql with the values as @p0, @p1, ... and fills into (when given) with the first row set.
        Friend Sub Run(sql As String, values As IList(Of Object), ByRef affected As Object, into As Recordset, timeout As Integer)
            If State <> ObjectStateEnum.adStateOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Using cmd As New NpgsqlCommand(sql, _cn, _tx)
                cmd.CommandTimeout = timeout
                If values IsNot Nothing Then
                    For i = 0 To values.Count - 1
                        cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                    Next
                End If
                Using rd = cmd.ExecuteReader()
                    Dim loaded = into Is Nothing
                    Do
                        If Not loaded AndAlso rd.FieldCount > 0 Then into.Load(rd) : loaded = True
                    Loop While rd.NextResult()
                    affected = rd.RecordsAffected
                    If into IsNot Nothing Then into.Opened = True   ' open even when the statement gave no rows
                End Using
            End Using
        End Sub
    End Class

    Public Class Recordset
        Friend ReadOnly Names As New List(Of String)
        Friend ReadOnly Types As New List(Of DataTypeEnum)
        Private ReadOnly _rows As New List(Of Object())
        Private _pos As Integer
        Friend Opened As Boolean
        Private _cn As Connection
        Private _source As String = ""
        Private _old As Object()                       ' the current row before Fields(x).Value was set
        Private ReadOnly _changed As New List(Of Integer)
        Private _adding As Boolean

        Public ReadOnly Property Fields As Fields
        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseClient

        Public Sub New()
            Fields = New Fields(Me)
        End Sub

        ' rs("name") and rs!name give the Field, as ADO's default Fields(...) does.
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Return Fields(Index)
            End Get
        End Property

        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(Opened, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return _rows.Count = 0 OrElse _pos >= _rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return _rows.Count = 0 OrElse _pos < 0
            End Get
        End Property

        Public Sub MoveNext()
            ' Here MoveNext at EOF and MovePrevious at BOF do nothing, whereas ADO raises an
            ' error. Moving off an edited row also does not save it here, whereas ADO calls Update
            ' first; the pending edits stay marked and later go to whichever row is then current.
            If _pos < _rows.Count Then _pos += 1
        End Sub

        Public Sub MovePrevious()
            If _pos >= 0 Then _pos -= 1
        End Sub

        Public Sub MoveFirst()
            _pos = 0
        End Sub

        Public Sub MoveLast()
            _pos = Math.Max(_rows.Count - 1, 0)
        End Sub

        Public Sub Open(Source As String, ActiveConnection As Connection, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenStatic,
                        Optional LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly, Optional Options As Integer = -1)
            ' Like Connection.Open, this reopens a Recordset that is already open instead of
            ' raising ADO's "object is open" error.
            Close()
            _cn = ActiveConnection
            _source = Source
            ' CursorType and LockType are ignored. So the default adLockReadOnly still lets Value
            ' be set and Update write to the table, whereas ADO refuses changes on a read-only
            ' Recordset.
            ActiveConnection.Run(Source, Nothing, Nothing, Me, ActiveConnection.CommandTimeout)
        End Sub

        Public Sub Close()
            Names.Clear() : Types.Clear() : _rows.Clear() : _changed.Clear()
            _pos = 0 : _old = Nothing : _adding = False : Opened = False
        End Sub

        ' Adds an empty row; the Fields set on it are inserted by Update.
        Public Sub AddNew()
            ' ADO's AddNew first saves any pending edit of the current row. Here the edits are
            ' dropped when _changed is cleared, so they are never written.
            Dim row(Names.Count - 1) As Object
            For i = 0 To row.Length - 1 : row(i) = DBNull.Value : Next
            _rows.Add(row)
            _pos = _rows.Count - 1
            _adding = True : _old = Nothing : _changed.Clear()
        End Sub

        ' Writes the Fields set since Open/AddNew/Update to the table named after FROM in the Open's SELECT:
        ' an INSERT after AddNew, else an UPDATE of the row that still has all its old values.
        Public Sub Update()
            If _changed.Count = 0 Then Return
            Dim table = Regex.Match(_source, "\bFROM\s+([\w.""]+)", RegexOptions.IgnoreCase).Groups(1).Value
            If _cn Is Nothing OrElse table = "" Then Throw New NotSupportedException("The ADODB stand-in updates only a Recordset opened on SELECT ... FROM table")
            Dim row = CurrentRow(), vals As New List(Of Object), cols As New List(Of String), sql As String
            For Each i In _changed : cols.Add(Names(i)) : vals.Add(row(i)) : Next
            If _adding Then
                sql = "INSERT INTO " & table & " (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", cols.Select(Function(c, k) "@p" & k)) & ")"
            Else
                Dim w As New List(Of String)
                For i = 0 To Names.Count - 1
                    If IsDBNull(_old(i)) Then w.Add(Names(i) & " IS NULL") Else w.Add(Names(i) & " = @p" & vals.Count) : vals.Add(_old(i))
                Next
                sql = "UPDATE " & table & " SET " & String.Join(", ", cols.Select(Function(c, k) c & " = @p" & k)) & " WHERE " & String.Join(" AND ", w)
            End If
            Dim n As Object = 0
            _cn.Run(sql, vals, n, Nothing, _cn.CommandTimeout)
            If CInt(n) = 0 Then Throw New InvalidOperationException("Row cannot be located for updating. Some values may have been changed since it was last read.")
            _changed.Clear() : _old = Nothing : _adding = False
        End Sub

        Friend Sub Load(rd As NpgsqlDataReader)
            For i = 0 To rd.FieldCount - 1
                Names.Add(rd.GetName(i))
                Types.Add(AdoType(rd.GetPostgresType(i).InternalName))
            Next
            While rd.Read()
                Dim row(rd.FieldCount - 1) As Object
                rd.GetValues(row)
                For i = 0 To row.Length - 1   ' a time column comes back as text
                    If rd.GetPostgresType(i).InternalName = "time" AndAlso Not IsDBNull(row(i)) Then row(i) = row(i).ToString()
                Next
                _rows.Add(row)
            End While
        End Sub

        Private Shared Function AdoType(pgType As String) As DataTypeEnum
            Select Case pgType
                Case "int2" : Return DataTypeEnum.adSmallInt
                Case "int4" : Return DataTypeEnum.adInteger
                Case "int8" : Return DataTypeEnum.adBigInt
                Case "numeric" : Return DataTypeEnum.adNumeric
                Case "float4" : Return DataTypeEnum.adSingle
                Case "float8" : Return DataTypeEnum.adDouble
                Case "bool" : Return DataTypeEnum.adBoolean
                Case "date" : Return DataTypeEnum.adDBDate
                Case "timestamp", "timestamptz" : Return DataTypeEnum.adDBTimeStamp
                Case "bpchar" : Return DataTypeEnum.adWChar
                Case Else : Return DataTypeEnum.adVarWChar   ' text, varchar, name, time (as text)
            End Select
        End Function

        Friend Function CurrentRow() As Object()
            If BOF OrElse EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
            Return _rows(_pos)
        End Function

        Friend Sub SetValue(i As Integer, v As Object)
            Dim row = CurrentRow()
            If _old Is Nothing AndAlso Not _adding Then _old = CType(row.Clone(), Object())
            row(i) = If(v, DBNull.Value)
            If Not _changed.Contains(i) Then _changed.Add(i)
        End Sub
    End Class

    Public Class Fields
        Private ReadOnly _rs As Recordset

        Friend Sub New(rs As Recordset)
            _rs = rs
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _rs.Names.Count
            End Get
        End Property

        ' By position, or by name without regard to case.
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Dim i = If(TypeOf Index Is String, _rs.Names.FindIndex(Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase)), CInt(Index))
                If i < 0 OrElse i >= _rs.Names.Count Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
                Return New Field(_rs, i)
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly _rs As Recordset
        Private ReadOnly _i As Integer

        Friend Sub New(rs As Recordset, i As Integer)
            _rs = rs
            _i = i
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _rs.Names(_i)
            End Get
        End Property

        Public ReadOnly Property Type As DataTypeEnum
            Get
                Return _rs.Types(_i)
            End Get
        End Property

        ' DBNull.Value for NULL.
        Public Property Value As Object
            Get
                Return _rs.CurrentRow()(_i)
            End Get
            Set(v As Object)
                _rs.SetValue(_i, v)
            End Set
        End Property

        ' rs!name & "" (CClientHandle.PrintFireAndSelect.vb) uses the value, as ADO's default Value does.
        Public Shared Operator &(f As Field, s As String) As String
            Return f.Value & s
        End Operator
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String = ""
        Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdText
        Public Property CommandTimeout As Integer = 30
        Public ReadOnly Property Parameters As New Parameters

        Public Function CreateParameter(Optional Name As String = "", Optional Type As DataTypeEnum = DataTypeEnum.adVarWChar,
                                        Optional Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput,
                                        Optional Size As Integer = 0, Optional Value As Object = Nothing) As Parameter
            ' Type, Direction and Size are ignored, unlike ADO, which keeps them on the Parameter.
            ' Every value is bound only by its .NET type.
            Return New Parameter With {.Name = Name, .Value = Value}
        End Function

        ' Runs CommandText with its "?" marks taken by the Parameters' values in order.
        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional Options As Integer = -1) As Recordset
            If CommandType = CommandTypeEnum.adCmdStoredProc Then Throw New NotSupportedException("The ADODB stand-in does not run stored procedures (adCmdStoredProc) on PostgreSQL")
            Dim parts = CommandText.Split("?"c), sql = parts(0)
            For i = 1 To parts.Length - 1 : sql &= "@p" & (i - 1) & parts(i) : Next
            Dim rs As New Recordset
            ' The Parameters argument is ignored. ADO would use that array of values in place of
            ' those in the Parameters collection.
            ActiveConnection.Run(sql, Me.Parameters.Values, RecordsAffected, rs, CommandTimeout)
            Return rs
        End Function
    End Class

    Public Class Parameters
        Private ReadOnly _list As New List(Of Parameter)

        Default Public ReadOnly Property Item(Index As Object) As Parameter
            Get
                If TypeOf Index Is String Then Return _list.First(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return _list(CInt(Index))
            End Get
        End Property

        Public Sub Append(p As Parameter)
            _list.Add(p)
        End Sub

        ' ADO asks the server for a stored procedure's parameters; PostgreSQL functions are called by SQL here.
        Public Sub Refresh()
            Throw New NotSupportedException("The ADODB stand-in does not read stored procedure parameters (Parameters.Refresh) on PostgreSQL")
        End Sub

        Friend ReadOnly Property Values As IList(Of Object)
            Get
                Return _list.Select(Function(p) p.Value).ToList()
            End Get
        End Property
    End Class

    Public Class Parameter
        Public Property Name As String = ""
        Public Property Value As Object
    End Class

End Namespace
