Option Compare Text

''' <summary>
''' A row of table ORDERH: an order head: the table, its guests and the order total. Each property is the column of its name, kept as text
''' in FitsData, which builds the insert and update SQL from the table's own column types.
''' </summary>
Public Class ORDERH
    Inherits FitsData

    ''' <summary>
    ''' Making the object reads nothing from the database here; it only passes the table name to
    ''' FitsData, so every property starts with whatever Item holds for a new row.
    ''' </summary>
    Public Sub New()
        ' This argument is the only place the class names its table, so aiming the class at
        ' another table means changing only this string.
        MyBase.New("ORDERH")
    End Sub

    ''' <summary>
    ''' Every property in this class works the same way: the getter reads Item and the setter writes
    ''' Item under one lower-case key. The key string, not the property name, picks the column, so
    ''' the two key strings in each property must stay identical, or a value set could not be read
    ''' back.
    ''' </summary>
    Public Property AreaNo() As String
        Get
            Return Item("areano")
        End Get
        Set(ByVal Value As String)
            Item("areano") = Value
        End Set
    End Property

    ''' <summary>
    ''' Dates and times are plain strings here; nothing in this class checks or reformats them, so
    ''' the text given reaches Item unchanged.
    ''' </summary>
    Public Property BillTime() As String
        Get
            Return Item("billtime")
        End Get
        Set(ByVal Value As String)
            Item("billtime") = Value
        End Set
    End Property

    Public Property CheckNo() As String
        Get
            Return Item("checkno")
        End Get
        Set(ByVal Value As String)
            Item("checkno") = Value
        End Set
    End Property

    ''' <summary>
    ''' CustTotal is stored on its own, and no code here adds up CustCount01 to CustCount04, so
    ''' changing a count leaves CustTotal as it was unless the caller also sets it.
    ''' </summary>
    Public Property CustTotal() As String
        Get
            Return Item("custtotal")
        End Get
        Set(ByVal Value As String)
            Item("custtotal") = Value
        End Set
    End Property

    ''' <summary>
    ''' The four count keys differ only in a two-digit suffix that is part of the column name, so a
    ''' key written as "custcount1" would not name the same column as "custcount01".
    ''' </summary>
    Public Property CustCount01() As String
        Get
            Return Item("custcount01")
        End Get
        Set(ByVal Value As String)
            Item("custcount01") = Value
        End Set
    End Property

    Public Property CustCount02() As String
        Get
            Return Item("custcount02")
        End Get
        Set(ByVal Value As String)
            Item("custcount02") = Value
        End Set
    End Property

    Public Property CustCount03() As String
        Get
            Return Item("custcount03")
        End Get
        Set(ByVal Value As String)
            Item("custcount03") = Value
        End Set
    End Property

    Public Property CustCount04() As String
        Get
            Return Item("custcount04")
        End Get
        Set(ByVal Value As String)
            Item("custcount04") = Value
        End Set
    End Property

    Public Property OPDate() As String
        Get
            Return Item("opdate")
        End Get
        Set(ByVal Value As String)
            Item("opdate") = Value
        End Set
    End Property

    ''' <summary>
    ''' The amount stays text, so a value such as "1250" or "12.50" goes to Item exactly as given,
    ''' with no rounding or parsing in this class.
    ''' </summary>
    Public Property OrderAmt() As String
        Get
            Return Item("orderamt")
        End Get
        Set(ByVal Value As String)
            Item("orderamt") = Value
        End Set
    End Property

    Public Property OrderDate() As String
        Get
            Return Item("orderdate")
        End Get
        Set(ByVal Value As String)
            Item("orderdate") = Value
        End Set
    End Property

    ''' <summary>
    ''' ORDERI has a property under the same "orderpid" key, but nothing here passes this value on
    ''' to items; a caller that builds items must copy it into each one.
    ''' </summary>
    Public Property OrderPID() As String
        Get
            Return Item("orderpid")
        End Get
        Set(ByVal Value As String)
            Item("orderpid") = Value
        End Set
    End Property

    Public Property POSID() As String
        Get
            Return Item("posid")
        End Get
        Set(ByVal Value As String)
            Item("posid") = Value
        End Set
    End Property

    Public Property ServID() As String
        Get
            Return Item("servid")
        End Get
        Set(ByVal Value As String)
            Item("servid") = Value
        End Set
    End Property

    Public Property StoreID() As String
        Get
            Return Item("storeid")
        End Get
        Set(ByVal Value As String)
            Item("storeid") = Value
        End Set
    End Property

    Public Property TblName() As String
        Get
            Return Item("tblname")
        End Get
        Set(ByVal Value As String)
            Item("tblname") = Value
        End Set
    End Property

    ''' <summary>
    ''' TblName, TblNo and TblSeq are three separate keys; setting one never fills the others.
    ''' </summary>
    Public Property TblNo() As String
        Get
            Return Item("tblno")
        End Get
        Set(ByVal Value As String)
            Item("tblno") = Value
        End Set
    End Property

    Public Property TblSeq() As String
        Get
            Return Item("tblseq")
        End Get
        Set(ByVal Value As String)
            Item("tblseq") = Value
        End Set
    End Property
End Class
