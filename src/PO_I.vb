''' <summary>
''' One order row of po_i, tied to its po_h header by OrderNo and numbered by ListNo.
''' </summary>
Public Class PO_I
    Inherits FitsData

    ''' <summary>
    ''' Binds the base record to po_i. Each property below is one lowercase key read and written
    ''' through Me.Item.
    ''' </summary>
    Sub New()
        MyBase.New("po_i")
    End Sub

    ''' <summary>
    ''' OrderNo links the row to its PO_H header. PO_H.NewItem copies this field and the other
    ''' header fields, down to UpdUserID, from the header.
    ''' </summary>
    Public Property OrderNo As String
        Get
            OrderNo = Me.Item("orderno")
        End Get
        Set(value As String)
            Me.Item("orderno") = value
        End Set
    End Property
    ''' <summary>
    ''' OrderDate, ShipDate and ShipTime are kept as text in whatever form the caller stores; no
    ''' date parsing happens here.
    ''' </summary>
    Public Property OrderDate As String
        Get
            OrderDate = Me.Item("orderdate")
        End Get
        Set(value As String)
            Me.Item("orderdate") = value
        End Set
    End Property
    Public Property OrderType As String
        Get
            OrderType = Me.Item("ordertype")
        End Get
        Set(value As String)
            Me.Item("ordertype") = value
        End Set
    End Property
    Public Property ShipDate As String
        Get
            ShipDate = Me.Item("shipdate")
        End Get
        Set(value As String)
            Me.Item("shipdate") = value
        End Set
    End Property
    Public Property ShipTime As String
        Get
            ShipTime = Me.Item("shiptime")
        End Get
        Set(value As String)
            Me.Item("shiptime") = value
        End Set
    End Property
    Public Property AreaCode As String
        Get
            AreaCode = Me.Item("areacode")
        End Get
        Set(value As String)
            Me.Item("areacode") = value
        End Set
    End Property
    Public Property PayType As String
        Get
            PayType = Me.Item("paytype")
        End Get
        Set(value As String)
            Me.Item("paytype") = value
        End Set
    End Property
    Public Property POSID As String
        Get
            POSID = Me.Item("posid")
        End Get
        Set(value As String)
            Me.Item("posid") = value
        End Set
    End Property
    Public Property SourceID As String
        Get
            SourceID = Me.Item("sourceid")
        End Get
        Set(value As String)
            Me.Item("sourceid") = value
        End Set
    End Property
    Public Property StoreID As String
        Get
            StoreID = Me.Item("storeid")
        End Get
        Set(value As String)
            Me.Item("storeid") = value
        End Set
    End Property
    Public Property UpdUserID As String
        Get
            UpdUserID = Me.Item("upduserid")
        End Get
        Set(value As String)
            Me.Item("upduserid") = value
        End Set
    End Property
    ''' <summary>
    ''' NewItem does not set ItemCode or any item field after it, so the caller fills them on each
    ''' row.
    ''' </summary>
    Public Property ItemCode As String
        Get
            ItemCode = Me.Item("itemcode")
        End Get
        Set(value As String)
            Me.Item("itemcode") = value
        End Set
    End Property
    Public Property ItemName As String
        Get
            ItemName = Me.Item("itemname")
        End Get
        Set(value As String)
            Me.Item("itemname") = value
        End Set
    End Property
    Public Property ItemType As String
        Get
            ItemType = Me.Item("itemtype")
        End Get
        Set(value As String)
            Me.Item("itemtype") = value
        End Set
    End Property
    Public Property KPType As String
        Get
            KPType = Me.Item("kptype")
        End Get
        Set(value As String)
            Me.Item("kptype") = value
        End Set
    End Property
    Public Property TypeName As String
        Get
            TypeName = Me.Item("typename")
        End Get
        Set(value As String)
            Me.Item("typename") = value
        End Set
    End Property
    ''' <summary>
    ''' DelMark is plain text, and nothing in this class filters rows by it.
    ''' </summary>
    Public Property DelMark As String
        Get
            DelMark = Me.Item("delmark")
        End Get
        Set(value As String)
            Me.Item("delmark") = value
        End Set
    End Property
    Public Property PriceType As String
        Get
            PriceType = Me.Item("pricetype")
        End Get
        Set(value As String)
            Me.Item("pricetype") = value
        End Set
    End Property
    Public Property PriceCap As String
        Get
            PriceCap = Me.Item("pricecap")
        End Get
        Set(value As String)
            Me.Item("pricecap") = value
        End Set
    End Property
    ''' <summary>
    ''' ListNo is the row's place in its order: one more than the rows already in PO_H.Items when
    ''' NewItem ran. It is stored as text and read back through ValFS and then CInt, so a fractional
    ''' stored value is rounded to even; for example, 2.5 gives 2.
    ''' </summary>
    Public Property ListNo As Integer
        Get
            ListNo = CInt(ValFS(Me.Item("listno")))
        End Get
        Set(value As Integer)
            Me.Item("listno") = CStr(value)
        End Set
    End Property
    ''' <summary>
    ''' TypeNo makes the same text-to-Integer round trip as ListNo.
    ''' </summary>
    Public Property TypeNo As Integer
        Get
            TypeNo = CInt(ValFS(Me.Item("typeno")))
        End Get
        Set(value As Integer)
            Me.Item("typeno") = CStr(value)
        End Set
    End Property
    ''' <summary>
    ''' Qty goes through ValFS and then Convert.ToInt64, which also rounds halves to even: a stored
    ''' 3.5 becomes 4 and 2.5 becomes 2.
    ''' </summary>
    Public Property Qty As Long
        Get
            Qty = Convert.ToInt64(ValFS(Me.Item("qty")))
        End Get
        Set(value As Long)
            Me.Item("qty") = CStr(value)
        End Set
    End Property
    ''' <summary>
    ''' Price and Amt are separate stored values; Amt is not computed here from Price times Qty.
    ''' </summary>
    Public Property Price As Decimal
        Get
            Price = ValFS(Me.Item("price"))
        End Get
        Set(value As Decimal)
            Me.Item("price") = CStr(value)
        End Set
    End Property
    Public Property Amt As Decimal
        Get
            Amt = ValFS(Me.Item("amt"))
        End Get
        Set(value As Decimal)
            Me.Item("amt") = CStr(value)
        End Set
    End Property
End Class
