Option Compare Text

''' <summary>
''' A row of table PO_H: a pre-order or outside order head. Each property is the column of its name, kept as text
''' in FitsData, which builds the insert and update SQL from the table's own column types.
''' </summary>
Public Class PO_H
    Inherits FitsData

    ''' <summary>
    ''' Passing "PO_H" to the base is the only place the class names its table.
    ''' </summary>
    Public Sub New()
        MyBase.New("PO_H")
    End Sub

    ''' <summary>
    ''' Addr and ShipAddr are separate columns; setting Addr never fills ShipAddr, so a caller that
    ''' wants the same address in both must set each one. Like every property here, one key serves
    ''' both the getter and the setter.
    ''' </summary>
    Public Property Addr() As String
        Get
            Return Item("addr")
        End Get
        Set(ByVal Value As String)
            Item("addr") = Value
        End Set
    End Property

    ''' <summary>
    ''' Amt, Discount, MiscAmt and PayedAmt are each stored as text on their own, and no total or
    ''' balance is worked out in this class. For Amt "500" and PayedAmt "200", an open amount of
    ''' "300" exists only if a caller computes it.
    ''' </summary>
    Public Property Amt() As String
        Get
            Return Item("amt")
        End Get
        Set(ByVal Value As String)
            Item("amt") = Value
        End Set
    End Property

    Public Property AreaCode() As String
        Get
            Return Item("areacode")
        End Get
        Set(ByVal Value As String)
            Item("areacode") = Value
        End Set
    End Property

    ''' <summary>
    ''' CustName, INVCustName and ShipCustName are three separate keys; filling one leaves the other
    ''' two as they were.
    ''' </summary>
    Public Property CustName() As String
        Get
            Return Item("custname")
        End Get
        Set(ByVal Value As String)
            Item("custname") = Value
        End Set
    End Property

    Public Property Discount() As String
        Get
            Return Item("discount")
        End Get
        Set(ByVal Value As String)
            Item("discount") = Value
        End Set
    End Property

    ''' <summary>
    ''' INVCustName, INVMark and INVType are kept as independent text; no value here is derived from
    ''' another.
    ''' </summary>
    Public Property INVCustName() As String
        Get
            Return Item("invcustname")
        End Get
        Set(ByVal Value As String)
            Item("invcustname") = Value
        End Set
    End Property

    Public Property INVMark() As String
        Get
            Return Item("invmark")
        End Get
        Set(ByVal Value As String)
            Item("invmark") = Value
        End Set
    End Property

    Public Property INVType() As String
        Get
            Return Item("invtype")
        End Get
        Set(ByVal Value As String)
            Item("invtype") = Value
        End Set
    End Property

    Public Property MiscAmt() As String
        Get
            Return Item("miscamt")
        End Get
        Set(ByVal Value As String)
            Item("miscamt") = Value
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
    ''' PO_I stores its own value under the same "orderno" key; nothing in this class pushes the
    ''' head's number to its items.
    ''' </summary>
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

    ''' <summary>
    ''' The key keeps the spelling "payedamt"; any other spelling would name a different column, and
    ''' the property would then read and write that column instead.
    ''' </summary>
    Public Property PayedAmt() As String
        Get
            Return Item("payedamt")
        End Get
        Set(ByVal Value As String)
            Item("payedamt") = Value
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

    Public Property ShipAddr() As String
        Get
            Return Item("shipaddr")
        End Get
        Set(ByVal Value As String)
            Item("shipaddr") = Value
        End Set
    End Property

    Public Property ShipCustName() As String
        Get
            Return Item("shipcustname")
        End Get
        Set(ByVal Value As String)
            Item("shipcustname") = Value
        End Set
    End Property

    ''' <summary>
    ''' ShipDate and ShipTime are separate text columns, and no combined date-time is built here.
    ''' PO_I has its own keys with the same names, and they are not filled from these.
    ''' </summary>
    Public Property ShipDate() As String
        Get
            Return Item("shipdate")
        End Get
        Set(ByVal Value As String)
            Item("shipdate") = Value
        End Set
    End Property

    ''' <summary>
    ''' ShipTEL1, ShipTEL2, TEL1 and TEL2 are four independent keys, and the digit suffix is part of
    ''' each column name.
    ''' </summary>
    Public Property ShipTEL1() As String
        Get
            Return Item("shiptel1")
        End Get
        Set(ByVal Value As String)
            Item("shiptel1") = Value
        End Set
    End Property

    Public Property ShipTEL2() As String
        Get
            Return Item("shiptel2")
        End Get
        Set(ByVal Value As String)
            Item("shiptel2") = Value
        End Set
    End Property

    Public Property ShipTerm() As String
        Get
            Return Item("shipterm")
        End Get
        Set(ByVal Value As String)
            Item("shipterm") = Value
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

    ''' <summary>
    ''' Status is free text to this class; the setter checks no allowed values and no order of
    ''' changes.
    ''' </summary>
    Public Property Status() As String
        Get
            Return Item("status")
        End Get
        Set(ByVal Value As String)
            Item("status") = Value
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

    Public Property TEL1() As String
        Get
            Return Item("tel1")
        End Get
        Set(ByVal Value As String)
            Item("tel1") = Value
        End Set
    End Property

    Public Property TEL2() As String
        Get
            Return Item("tel2")
        End Get
        Set(ByVal Value As String)
            Item("tel2") = Value
        End Set
    End Property

    Public Property UBNo() As String
        Get
            Return Item("ubno")
        End Get
        Set(ByVal Value As String)
            Item("ubno") = Value
        End Set
    End Property

    ''' <summary>
    ''' UpdUserID is not filled in automatically when another property changes; the caller sets it
    ''' like any other column.
    ''' </summary>
    Public Property UpdUserID() As String
        Get
            Return Item("upduserid")
        End Get
        Set(ByVal Value As String)
            Item("upduserid") = Value
        End Set
    End Property

    ''' <summary>
    ''' VIPNo is passed to Item unchanged, with no check of its format or length.
    ''' </summary>
    Public Property VIPNo() As String
        Get
            Return Item("vipno")
        End Get
        Set(ByVal Value As String)
            Item("vipno") = Value
        End Set
    End Property
End Class
