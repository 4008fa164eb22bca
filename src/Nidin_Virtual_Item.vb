''' <summary>
''' Holds a virtual product. Unlike the other members, Amount and Money are public fields rather
''' than properties.
''' </summary>
Public Class Nidin_Virtual_Item
    Public Property Product_ID As Integer = 0
    Public Property Vendor_Custom_ID As String = ""
    Public Property Item_Code As String = ""
    Public Property Name As String = ""
    Public Property Price As Decimal = 0
    Public Amount As Integer = 0
    Public Money As Decimal = 0
End Class
