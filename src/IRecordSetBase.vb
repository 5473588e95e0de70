''' <summary>
''' Declares the database-neutral contracts used across the program. A connection's Execute runs SQL
''' and returns a record set, and it passes the affected-row count back by reference. The enums give
''' the form modes and the coarse field type categories. The record set is a cursor over
''' string-valued fields that can move both ways and export rows to delimited files.
''' </summary>
Public Interface IConnection
    Function Execute(Optional psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As IRecordSetBase
End Interface


Public Enum FormMode
    AddNew = 0
    Update = 1
    Delete = 2
    Browse = 3
    Print = 4
    Init = 5
End Enum

Public Enum FitsDataType
    Text
    Numeric
    DateTime
    Unknown
End Enum
Public Interface IRecordSetBase
    ''' <summary>
    ''' Both indexers return text, so callers convert values themselves, with DataType telling them
    ''' how a column should be read.
    ''' </summary>
    Default ReadOnly Property Item(Index As Integer) As String
    Default ReadOnly Property Item(FieldName As String) As String
    ReadOnly Property EOF As Boolean
    Function MoveNext() As Boolean
    Function MovePrevious() As Boolean
    Function MoveLast() As Boolean
    Function MoveFirst() As Boolean
    ReadOnly Property FieldCount() As Integer
    ReadOnly Property DataType(Index As Integer) As FitsDataType
    ReadOnly Property IndexOf(psFieldName As String) As Integer
    ReadOnly Property IsNull As Boolean
    Function WriteToFile(psFileName As String, Optional psTableName As String = "", Optional pbAppend As Boolean = False, Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean
    ''' <summary>
    ''' The same export as the overload above, but with an explicit text encoding.
    ''' </summary>
    Function WriteToFile(psFileName As String, pEncoding As System.Text.Encoding, Optional psTableName As String = "", Optional pbAppend As Boolean = False, Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean
    Function WriteToLine(Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As String
    ''' <summary>
    ''' A CSV shortcut with no quoting or separator options exposed.
    ''' </summary>
    Function WriteToCSV(psFileName As String, Optional psTableName As String = "", Optional pbAppend As Boolean = False) As Boolean
End Interface
