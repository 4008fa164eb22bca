''' <summary>
''' Identifies one product by numeric ID, vendor custom ID and name.
''' </summary>
Public Class Nidin_Allowance_Product
    Public Property Product_ID As Integer = 0
    Public Property Vendor_Custom_ID As String = ""
    Public Property Name As String = ""
End Class
