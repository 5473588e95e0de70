' Holds one database row as a string dictionary and tracks whether the row is new, changed, marked
' for deletion or untouched, so Save can choose between insert, update, delete or nothing. Rows
' come in through the ADODB constructor, which turns dates and numbers into fixed text forms.
' Every write through Item then recomputes the status from RNo. Derived classes supply AddNew and
' Update for both connection types, and LoadFG copies a list of records into a grid by column
' name. Option Compare Text makes plain string comparisons here case-insensitive, but dictionary
' lookups are not, hence all keys are lowercased.
Option Compare Text
Public MustInherit Class RecordBase
    ''' <summary>
    ''' Field values keyed by lowercase field name, because the default dictionary comparer is
    ''' case-sensitive.
    ''' </summary>
    Protected mDict As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' An empty table name blocks both the delete path in Save and CanDelete.
    ''' </summary>
    Protected mTableName As String = ""
    Sub New()
        mDict = New Dictionary(Of String, String)
        ' A blank record starts Empty, so Save does nothing until a field is set.
        mStatus = RecordStatus.Empty
    End Sub
    Sub New(ByRef pRS As ADODB.Recordset)

        mDict = New Dictionary(Of String, String)
        With pRS
            ' On an empty recordset the dictionary stays empty and the status keeps its default
            ' value, Original.
            If .EOF Then Exit Sub

            Dim I As Integer
            Dim lKey, lVal As String
            Dim lType As ADODB.DataTypeEnum
            For I = 0 To .Fields.Count - 1
                lKey = .Fields(I).Name.ToLower
                ' Appending an empty string turns a null field into empty text instead of failing.
                lVal = .Fields(I).Value & ""
                lType = .Fields(I).Type
                Select Case lType

                    Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBTimeStamp, ADODB.DataTypeEnum.adFileTime
                        lVal = FormatDate(lVal)
                    Case ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adNumeric
                        ' Numeric text is reparsed and turned back into a string, so "12.50"
                        ' becomes "12.5" and a null value becomes "0" because Val of an empty
                        ' string is 0.
                        Dim ldVal As Double = Val(lVal)
                        lVal = ldVal
                End Select
                mDict.Add(lKey, lVal)
            Next
            mStatus = RecordStatus.Original 'no modify
        End With
    End Sub

    Public Shared Sub LoadFG(ByRef pGrid As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic, pList As List(Of RecordBase))
        ' Drops all data rows, keeping only the fixed header rows, before refilling.
        pGrid.Rows = pGrid.FixedRows
        Dim I As Integer
        Dim lBase As RecordBase
        For I = 0 To pList.Count - 1
            lBase = pList(I)
            pGrid.AddItem("")
            Dim II As Integer
            Dim lKey, lVal As String
            For II = 0 To pGrid.Cols - 1
                lKey = pGrid.ColumnCollection(II).Name
                ' A column's Name must match a field name; unknown names produce an empty cell.
                lVal = lBase.Item(lKey)
                pGrid(pGrid.Rows - 1, II) = lVal
            Next
        Next
    End Sub
    Public Function Save(ByRef pCnt As FitsConnection) As Boolean
        ' Empty writes nothing and succeeds, Delete needs a table name, and every other status,
        ' Original included, is written through AddNew or Update.
        Select Case RecStatus
            Case RecordStatus.Empty
                'nochange
                Return True
            Case RecordStatus.Delete
                If mTableName = "" Then
                    Return False
                Else
                    'Delete
                    Return pCnt.DelByRNo(mTableName, RNo)
                End If
            Case Else
                ' A record with no rno has never been stored, so it is inserted whatever its
                ' status.
                If RNo = 0 Then
                    Return AddNew(pCnt)
                Else
                    'update
                    If RecStatus = RecordStatus.AddNew Then
                        Return AddNew(pCnt)
                    Else
                        Return Update(pCnt)

                    End If

                End If
        End Select
    End Function
    Public Function Delete(pCnt As FitsConnection) As Boolean
        Dim lsSQL As String, l As Long
        Dim liRct As Integer

        l = RNo
        ' With no row number or table name there is nothing to delete, and this is reported as
        ' success.
        If Not CanDelete() Then Return True

        'delete
        lsSQL = "delete from " & mTableName & " where rno =  " & l
        liRct = 0
        Try
            pCnt.Execute(lsSQL, liRct)
            ' Success depends on the driver reporting at least one affected row through the ByRef
            ' count.
            If liRct > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Errors are logged together with the SQL text and turned into a False result.
            WriteErr(ex, "", lsSQL)
            Return False
        End Try
    End Function

    Public ReadOnly Property CanDelete As Boolean
        Get
            If RNo > 0 AndAlso mTableName <> "" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public MustOverride Function AddNew(ByRef pCnt As FitsConnection) As Boolean

    Public MustOverride Function Update(pCnt As FitsConnection) As Boolean

    Public MustOverride Function AddNew(ByRef pCnt As ADODB.Connection) As Boolean

    Public MustOverride Function Update(pCnt As ADODB.Connection) As Boolean

    Public ReadOnly Property Count As Integer
        Get
            Return mDict.Count
        End Get
    End Property

    Public Property RecStatus As RecordStatus
        Get
            Return mStatus
        End Get
        Set(value As RecordStatus)
            ' Requests are adjusted by RNo: Delete on an unsaved record becomes Empty, so Save
            ' skips it, and Update on an unsaved record becomes AddNew; with RNo 7, any value is
            ' kept as given.
            If value = RecordStatus.Delete AndAlso RNo = 0 Then
                mStatus = RecordStatus.Empty
            ElseIf RNo = 0 AndAlso value = RecordStatus.Update Then
                mStatus = RecordStatus.AddNew
            Else
                mStatus = value
            End If

        End Set
    End Property
    Private mStatus As RecordStatus
    Public Default Property Item(ByVal psKey As String) As String
        Get
            Dim I As Integer
            Dim lsKey As String
            lsKey = psKey.ToLower
            ' Missing fields read as empty text rather than throwing.
            If Not mDict.ContainsKey(lsKey) Then Return ""
            Return mDict(lsKey)
        End Get
        Set(ByVal value As String)
            Dim I As Integer, lsKey As String
            lsKey = psKey.ToLower
            If Not mDict.ContainsKey(lsKey) Then
                mDict.Add(lsKey, value)
            Else
                mDict(lsKey) = value
            End If

            ' Any write marks the record dirty, and because this runs after the store, writing rno
            ' itself, say "5" on a blank record, leaves it as Update rather than AddNew.
            If RNo = 0 Then
                mStatus = RecordStatus.AddNew
            Else
                mStatus = RecordStatus.Update
            End If
        End Set
    End Property

    Public ReadOnly Property RNo As Long
        Get
            If mDict.ContainsKey("rno") Then
                ' Val takes the leading number, so a missing or non-numeric rno gives 0, meaning
                ' not yet saved.
                Return Val(mDict("rno"))
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' These accessors share the same dictionary, so setting Remark or UserID also marks the record
    ''' as changed.
    ''' </summary>
    Public Property Remark As String
        Get
            Return Me("Remark")
        End Get
        Set(value As String)
            Me("Remark") = value
        End Set
    End Property

    Public Property UserID As String
        Get
            Return Me("UserID")
        End Get
        Set(value As String)
            Me("UserID") = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only, so this value only comes from a loaded row or a direct Item write.
    ''' </summary>
    Public ReadOnly Property FileDate As String
        Get
            Return Me("FileDate")
        End Get
    End Property

    Public ReadOnly Property UpdDate As String
        Get
            Return Me("UpdDate")
        End Get
    End Property

    Private Function FormatDate(psDate As String) As String
        If psDate = "" Then
            Return ""
        End If
        ' Unparseable text is blanked instead of raising an error.
        If Not IsDate(psDate) Then
            Return ""
        End If
        psDate = psDate.Trim
        Dim ldDate As DateTime
        Dim liLen As Integer
        liLen = psDate.Length
        ldDate = CVDate(psDate)

        ' The trimmed input length decides whether a time part is kept: a ten-character yyyy-MM-dd
        ' value stays date only, while anything longer is written with hours, minutes and seconds.
        If liLen > 10 Then
            FormatDate = Format(ldDate, "yyyy-MM-dd HH:mm:ss")
        Else
            FormatDate = Format(ldDate, "yyyy-MM-dd")
        End If
    End Function


End Class
