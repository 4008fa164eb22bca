''' <summary>
''' Holds one option chosen on an item. Unlike Nidin_Item, its Amount and Show_Amount are Integer,
''' while Price and Money stay Decimal.
''' </summary>
Public Class Nidin_ItemOptional
    Public Property Option_ID As Integer = 0
    Public Property Vendor_Custom_ID As String = ""
    Public Property Name As String = ""
    Public Property Price As Decimal = 0
    Public Property Amount As Integer = 0
    Public Property Show_Amount As Integer = 0
    Public Property Money As Decimal = 0
    Public Property Sub_Type As Integer = 0
End Class
