Option Compare Text

''' <summary>
''' A row of table ORDERI: one ordered item of an order head (OrderPID). Each property is the column of its name, kept as text
''' in FitsData, which builds the insert and update SQL from the table's own column types.
''' </summary>
Public Class ORDERI
    Inherits FitsData

    ''' <summary>
    ''' The constructor only passes "ORDERI" to the base; that string alone decides which table
    ''' these rows belong to.
    ''' </summary>
    Public Sub New()
        MyBase.New("ORDERI")
    End Sub

    ''' <summary>
    ''' Amt is stored apart from Price and Qty, and nothing here multiplies them. For Price "80" and
    ''' Qty "3", Amt becomes "240" only if the caller sets it to that. As with every property in
    ''' this class, one lower-case key serves both the getter and the setter.
    ''' </summary>
    Public Property Amt() As String
        Get
            Return Item("amt")
        End Get
        Set(ByVal Value As String)
            Item("amt") = Value
        End Set
    End Property

    ''' <summary>
    ''' AvailQty and Qty use different keys, so changing Qty leaves AvailQty untouched.
    ''' </summary>
    Public Property AvailQty() As String
        Get
            Return Item("availqty")
        End Get
        Set(ByVal Value As String)
            Item("availqty") = Value
        End Set
    End Property

    Public Property CtrlFlag() As String
        Get
            Return Item("ctrlflag")
        End Get
        Set(ByVal Value As String)
            Item("ctrlflag") = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting DelMark only stores text under its key; this class removes no row, and the meaning
    ''' of any mark value is not decided here.
    ''' </summary>
    Public Property DelMark() As String
        Get
            Return Item("delmark")
        End Get
        Set(ByVal Value As String)
            Item("delmark") = Value
        End Set
    End Property

    Public Property ItemCode() As String
        Get
            Return Item("itemcode")
        End Get
        Set(ByVal Value As String)
            Item("itemcode") = Value
        End Set
    End Property

    Public Property ItemName() As String
        Get
            Return Item("itemname")
        End Get
        Set(ByVal Value As String)
            Item("itemname") = Value
        End Set
    End Property

    Public Property ItemRemark() As String
        Get
            Return Item("itemremark")
        End Get
        Set(ByVal Value As String)
            Item("itemremark") = Value
        End Set
    End Property

    Public Property ItemType() As String
        Get
            Return Item("itemtype")
        End Get
        Set(ByVal Value As String)
            Item("itemtype") = Value
        End Set
    End Property

    ''' <summary>
    ''' KPMark, KPort and KSMark are three independent keys; each setter writes only its own column.
    ''' </summary>
    Public Property KPMark() As String
        Get
            Return Item("kpmark")
        End Get
        Set(ByVal Value As String)
            Item("kpmark") = Value
        End Set
    End Property

    Public Property KPort() As String
        Get
            Return Item("kport")
        End Get
        Set(ByVal Value As String)
            Item("kport") = Value
        End Set
    End Property

    Public Property KSMark() As String
        Get
            Return Item("ksmark")
        End Get
        Set(ByVal Value As String)
            Item("ksmark") = Value
        End Set
    End Property

    Public Property ListNo() As String
        Get
            Return Item("listno")
        End Get
        Set(ByVal Value As String)
            Item("listno") = Value
        End Set
    End Property

    ''' <summary>
    ''' OPDate and OrderDate are separate text columns; setting one never fills the other, and
    ''' neither is checked as a date here.
    ''' </summary>
    Public Property OPDate() As String
        Get
            Return Item("opdate")
        End Get
        Set(ByVal Value As String)
            Item("opdate") = Value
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
    ''' The key "orderpid" is the same text that ORDERH's OrderPID uses. Nothing here reads the
    ''' head's value, so each item gets it only when the caller sets it.
    ''' </summary>
    Public Property OrderPID() As String
        Get
            Return Item("orderpid")
        End Get
        Set(ByVal Value As String)
            Item("orderpid") = Value
        End Set
    End Property

    Public Property OrderTime() As String
        Get
            Return Item("ordertime")
        End Get
        Set(ByVal Value As String)
            Item("ordertime") = Value
        End Set
    End Property

    Public Property OrderUserID() As String
        Get
            Return Item("orderuserid")
        End Get
        Set(ByVal Value As String)
            Item("orderuserid") = Value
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

    ''' <summary>
    ''' Price, PriceCap and PriceType are unrelated strings to this class; Price is never compared
    ''' against PriceCap here.
    ''' </summary>
    Public Property Price() As String
        Get
            Return Item("price")
        End Get
        Set(ByVal Value As String)
            Item("price") = Value
        End Set
    End Property

    Public Property PriceCap() As String
        Get
            Return Item("pricecap")
        End Get
        Set(ByVal Value As String)
            Item("pricecap") = Value
        End Set
    End Property

    Public Property PriceType() As String
        Get
            Return Item("pricetype")
        End Get
        Set(ByVal Value As String)
            Item("pricetype") = Value
        End Set
    End Property

    Public Property Qty() As String
        Get
            Return Item("qty")
        End Get
        Set(ByVal Value As String)
            Item("qty") = Value
        End Set
    End Property

    ''' <summary>
    ''' ORDERH keeps CheckNo under "checkno", while this key is "refcheckno", a different column. No
    ''' value moves between the two in this code.
    ''' </summary>
    Public Property RefCheckNo() As String
        Get
            Return Item("refcheckno")
        End Get
        Set(ByVal Value As String)
            Item("refcheckno") = Value
        End Set
    End Property

    Public Property RefKPType() As String
        Get
            Return Item("refkptype")
        End Get
        Set(ByVal Value As String)
            Item("refkptype") = Value
        End Set
    End Property

    ''' <summary>
    ''' ServType is free text; the setter accepts any value without checking it against a list.
    ''' </summary>
    Public Property ServType() As String
        Get
            Return Item("servtype")
        End Get
        Set(ByVal Value As String)
            Item("servtype") = Value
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

    Public Property TblSeq() As String
        Get
            Return Item("tblseq")
        End Get
        Set(ByVal Value As String)
            Item("tblseq") = Value
        End Set
    End Property

    ''' <summary>
    ''' TypeNo is also a key in PO_I, but each class sends it only to its own table.
    ''' </summary>
    Public Property TypeNo() As String
        Get
            Return Item("typeno")
        End Get
        Set(ByVal Value As String)
            Item("typeno") = Value
        End Set
    End Property
End Class
