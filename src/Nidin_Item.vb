''' <summary>
''' Holds one line item. Items nests child Nidin_Item entries recursively and Options holds
''' Nidin_ItemOptional entries. Both start as Nothing until set, as does Vendor_Custom_ID, which has
''' no initializer.
''' </summary>
Public Class Nidin_Item
    Public Property Memo As String = ""
    Public Property Remark As String = ""
    Public Property Product_ID As Integer
    Public Property Vendor_Custom_ID As String
    Public Property Name As String = ""
    Public Property Price As Decimal = 0
    Public Property Amount As Decimal = 0
    Public Property Show_Amount As Decimal = 0
    Public Property Money As Decimal = 0
    Public Property sub_type As Integer = 0
    Public Property Items As List(Of Nidin_Item)
    Public Property Options As List(Of Nidin_ItemOptional)
End Class
