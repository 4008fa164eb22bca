''' <summary>
''' Holds an allowance record. Its numeric fields default to zero, and item_list stays Nothing until
''' assigned.
''' </summary>
Public Class Nidin_Allowance_Item
    Public Property Setting_ID As Integer = 0
    Public Property Vendor_Custom_ID As String = ""
    Public Property Allowance As Decimal = 0
    Public Property Match_Amount As Integer = 0
    Public Property Money As Decimal = 0
    Public Property item_list As List(Of Nidin_Allowance_Product)
End Class
