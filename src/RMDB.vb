Option Compare Text

''' <summary>
''' RMDB and RMRST are FitsConnection and FitsRS under the names some callers use. They stay types
''' of their own so that FitsData's overloads for them and for FitsConnection/FitsRS stay apart.
''' </summary>
Public Class RMDB
    Inherits FitsConnection

    Public Sub New(ByVal psConnectionString As String)
        MyBase.New(psConnectionString)
    End Sub

    Public Shadows Function Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As RMRST
        Return New RMRST(MyBase.Execute(psSQL, piRecAffected).ADORecordset)
    End Function
End Class

Public Class RMRST
    Inherits FitsRS

    Public Sub New(pRS As ADODB.Recordset)
        MyBase.New(pRS)
    End Sub

    ''' <summary>
    ''' The current row as lowercased field name to text, or Nothing at EOF.
    ''' </summary>
    Public Function GetRecord() As Dictionary(Of String, String)
        If EOF Then Return Nothing
        Dim dic As New Dictionary(Of String, String)
        For i As Integer = 0 To FieldCount - 1
            dic(FieldName(i).ToLower) = Item(i)
        Next
        Return dic
    End Function
End Class
