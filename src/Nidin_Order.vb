''' <summary>
''' Holds one order from the detail reply: its info, invoice usage, payments, items and discounts.
''' </summary>
Public Class Nidin_Order
    Public Property Order_Info As Nidin_OrderInfo
    Public Property Invoice_Usage As Nidin_Invoice_Usage
    Public Property Order_Payments As List(Of Nidin_Payment)
    Public Property Items As List(Of Nidin_Item)
    Public Property Discounts As List(Of Nidin_Discount)
End Class
