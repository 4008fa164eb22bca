''' <summary>
''' One order header of po_h. Its rows in po_i are gathered in Items and written by the caller.
''' </summary>
Public Class PO_H
    Inherits FitsData

    ''' <summary>
    ''' Rows of this order. NewItem reads Items.Count but never adds to it, so the caller must add
    ''' each new row before asking for the next one.
    ''' </summary>
    Public Items As New List(Of PO_I)

    ''' <summary>
    ''' Binds the base record to po_h. Every property below reads and writes one lowercase key
    ''' through Me.Item.
    ''' </summary>
    Sub New()
        MyBase.New("po_h")
    End Sub

    ''' <summary>
    ''' A new po_i row with this order's fields and the next ListNo after the rows in Items.
    ''' </summary>
    Public Function NewItem() As PO_I
        ' Builds a row that carries this header's order, shipping, area, payment, source and user
        ' fields, so the row joins its header by OrderNo. Status, invoice, customer, contact and
        ' amount fields stay on the header only.
        Dim lItem As New PO_I
        With lItem
            ' Header values are read at call time, so set OrderNo and the other copied fields
            ' before calling NewItem; rows made earlier keep the values they had.
            .OrderNo = OrderNo
            .OrderDate = OrderDate
            .OrderType = OrderType
            .ShipDate = ShipDate
            .ShipTime = ShipTime
            .AreaCode = AreaCode
            .PayType = PayType
            .POSID = POSID
            .SourceID = SourceID
            .StoreID = StoreID
            .UserID = UserID
            .UpdUserID = UpdUserID
            ' Numbering follows the rows already in Items. With two rows added, the new row gets
            ' ListNo 3; if the caller does not add it, the next call gives 3 again.
            .ListNo = Items.Count + 1
        End With
        ' The row is returned unattached. Adding it to Items and writing it out are left to the
        ' caller.
        Return lItem
    End Function

    ''' <summary>
    ''' Each string property maps to one lowercase key, and the value comes back exactly as Me.Item
    ''' returns it, with no trimming or checks here.
    ''' </summary>
    Public Property OrderNo As String
        Get
            OrderNo = Me.Item("orderno")
        End Get
        Set(value As String)
            Me.Item("orderno") = value
        End Set
    End Property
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
    ''' <summary>
    ''' POSID, SourceID and StoreID are among the fields NewItem copies to each row, so they must be
    ''' set before rows are created.
    ''' </summary>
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
    ''' Status is kept as text, and NewItem does not copy it to the rows.
    ''' </summary>
    Public Property Status As String
        Get
            Status = Me.Item("status")
        End Get
        Set(value As String)
            Me.Item("status") = value
        End Set
    End Property
    ''' <summary>
    ''' The INV fields, UBNo and the customer and ship-to contact fields apply to the whole order;
    ''' none of them is copied to PO_I.
    ''' </summary>
    Public Property INVCustName As String
        Get
            INVCustName = Me.Item("invcustname")
        End Get
        Set(value As String)
            Me.Item("invcustname") = value
        End Set
    End Property
    Public Property INVMark As String
        Get
            INVMark = Me.Item("invmark")
        End Get
        Set(value As String)
            Me.Item("invmark") = value
        End Set
    End Property
    Public Property INVType As String
        Get
            INVType = Me.Item("invtype")
        End Get
        Set(value As String)
            Me.Item("invtype") = value
        End Set
    End Property
    Public Property UBNo As String
        Get
            UBNo = Me.Item("ubno")
        End Get
        Set(value As String)
            Me.Item("ubno") = value
        End Set
    End Property
    Public Property CustName As String
        Get
            CustName = Me.Item("custname")
        End Get
        Set(value As String)
            Me.Item("custname") = value
        End Set
    End Property
    Public Property Addr As String
        Get
            Addr = Me.Item("addr")
        End Get
        Set(value As String)
            Me.Item("addr") = value
        End Set
    End Property
    Public Property ClearMark As String
        Get
            ClearMark = Me.Item("clearmark")
        End Get
        Set(value As String)
            Me.Item("clearmark") = value
        End Set
    End Property
    Public Property TEL1 As String
        Get
            TEL1 = Me.Item("tel1")
        End Get
        Set(value As String)
            Me.Item("tel1") = value
        End Set
    End Property
    Public Property TEL2 As String
        Get
            TEL2 = Me.Item("tel2")
        End Get
        Set(value As String)
            Me.Item("tel2") = value
        End Set
    End Property
    Public Property ShipCustName As String
        Get
            ShipCustName = Me.Item("shipcustname")
        End Get
        Set(value As String)
            Me.Item("shipcustname") = value
        End Set
    End Property
    Public Property ShipAddr As String
        Get
            ShipAddr = Me.Item("shipaddr")
        End Get
        Set(value As String)
            Me.Item("shipaddr") = value
        End Set
    End Property
    Public Property ShipTEL1 As String
        Get
            ShipTEL1 = Me.Item("shiptel1")
        End Get
        Set(value As String)
            Me.Item("shiptel1") = value
        End Set
    End Property
    Public Property ShipTEL2 As String
        Get
            ShipTEL2 = Me.Item("shiptel2")
        End Get
        Set(value As String)
            Me.Item("shiptel2") = value
        End Set
    End Property
    Public Property ShipTerm As String
        Get
            ShipTerm = Me.Item("shipterm")
        End Get
        Set(value As String)
            Me.Item("shipterm") = value
        End Set
    End Property
    Public Property VIPNo As String
        Get
            VIPNo = Me.Item("vipno")
        End Get
        Set(value As String)
            Me.Item("vipno") = value
        End Set
    End Property
    ''' <summary>
    ''' Money is stored as text. The getter turns the stored string into a Decimal through ValFS,
    ''' and the setter writes CStr of the value back under the same key.
    ''' </summary>
    Public Property Amt As Decimal
        Get
            Amt = ValFS(Me.Item("amt"))
        End Get
        Set(value As Decimal)
            Me.Item("amt") = CStr(value)
        End Set
    End Property
    ''' <summary>
    ''' Discount, MiscAmt and PayedAmt use the same text-to-Decimal pattern as Amt. Nothing here
    ''' checks that they agree with each other or with the row amounts.
    ''' </summary>
    Public Property Discount As Decimal
        Get
            Discount = ValFS(Me.Item("discount"))
        End Get
        Set(value As Decimal)
            Me.Item("discount") = CStr(value)
        End Set
    End Property
    Public Property MiscAmt As Decimal
        Get
            MiscAmt = ValFS(Me.Item("miscamt"))
        End Get
        Set(value As Decimal)
            Me.Item("miscamt") = CStr(value)
        End Set
    End Property
    Public Property PayedAmt As Decimal
        Get
            PayedAmt = ValFS(Me.Item("payedamt"))
        End Get
        Set(value As Decimal)
            Me.Item("payedamt") = CStr(value)
        End Set
    End Property
End Class
