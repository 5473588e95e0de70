Option Compare Text

''' <summary>
''' A row of table PO_I: one item of a pre-order (OrderNo). Each property is the column of its name, kept as text
''' in FitsData, which builds the insert and update SQL from the table's own column types.
''' </summary>
Public Class PO_I
    Inherits FitsData

    ''' <summary>
    ''' The constructor hands "PO_I" to the base, and that string alone ties these rows to their
    ''' table.
    ''' </summary>
    Public Sub New()
        MyBase.New("PO_I")
    End Sub

    ''' <summary>
    ''' Amt is kept apart from Price and Qty, and nothing here computes it. For Price "45" and Qty
    ''' "2", Amt holds "90" only if the caller sets it. Every property here reads and writes Item
    ''' through one key that must match in the getter and the setter.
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
    ''' AreaCode, OrderDate, OrderType, PayType, POSID, SourceID and StoreID use the same keys as in
    ''' PO_H, but each item stores its own value. Nothing here reads them from the head, so the
    ''' caller must keep them in step.
    ''' </summary>
    Public Property AreaCode() As String
        Get
            Return Item("areacode")
        End Get
        Set(ByVal Value As String)
            Item("areacode") = Value
        End Set
    End Property

    ''' <summary>
    ''' DelMark only stores text; no row is deleted by this class.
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

    Public Property ItemType() As String
        Get
            Return Item("itemtype")
        End Get
        Set(ByVal Value As String)
            Item("itemtype") = Value
        End Set
    End Property

    ''' <summary>
    ''' KPType here and RefKPType in ORDERI are different keys, so the two values are never
    ''' exchanged by this code.
    ''' </summary>
    Public Property KPType() As String
        Get
            Return Item("kptype")
        End Get
        Set(ByVal Value As String)
            Item("kptype") = Value
        End Set
    End Property

    ''' <summary>
    ''' ListNo is plain text, so no order or uniqueness among the items of one OrderNo is enforced
    ''' here.
    ''' </summary>
    Public Property ListNo() As String
        Get
            Return Item("listno")
        End Get
        Set(ByVal Value As String)
            Item("listno") = Value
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

    Public Property OrderNo() As String
        Get
            Return Item("orderno")
        End Get
        Set(ByVal Value As String)
            Item("orderno") = Value
        End Set
    End Property

    Public Property OrderType() As String
        Get
            Return Item("ordertype")
        End Get
        Set(ByVal Value As String)
            Item("ordertype") = Value
        End Set
    End Property

    Public Property PayType() As String
        Get
            Return Item("paytype")
        End Get
        Set(ByVal Value As String)
            Item("paytype") = Value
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

    Public Property Price() As String
        Get
            Return Item("price")
        End Get
        Set(ByVal Value As String)
            Item("price") = Value
        End Set
    End Property

    ''' <summary>
    ''' PriceCap is stored beside Price, but the setter does not compare the two.
    ''' </summary>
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

    Public Property ShipDate() As String
        Get
            Return Item("shipdate")
        End Get
        Set(ByVal Value As String)
            Item("shipdate") = Value
        End Set
    End Property

    Public Property ShipTime() As String
        Get
            Return Item("shiptime")
        End Get
        Set(ByVal Value As String)
            Item("shiptime") = Value
        End Set
    End Property

    Public Property SourceID() As String
        Get
            Return Item("sourceid")
        End Get
        Set(ByVal Value As String)
            Item("sourceid") = Value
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

    ''' <summary>
    ''' TypeName and TypeNo are separate keys; setting TypeNo does not look up or fill TypeName.
    ''' </summary>
    Public Property TypeName() As String
        Get
            Return Item("typename")
        End Get
        Set(ByVal Value As String)
            Item("typename") = Value
        End Set
    End Property

    Public Property TypeNo() As String
        Get
            Return Item("typeno")
        End Get
        Set(ByVal Value As String)
            Item("typeno") = Value
        End Set
    End Property

    ''' <summary>
    ''' UpdUserID is set by the caller like any other column; changing another property does not
    ''' update it.
    ''' </summary>
    Public Property UpdUserID() As String
        Get
            Return Item("upduserid")
        End Get
        Set(ByVal Value As String)
            Item("upduserid") = Value
        End Set
    End Property
End Class
