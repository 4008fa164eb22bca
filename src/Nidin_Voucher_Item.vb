''' <summary>
''' Holds one voucher's item ID, name, Decimal money, guarantee number and write-off code.
''' </summary>
Public Class Nidin_Voucher_Item
    Public Property Item_ID As Integer = 0
    Public Property Name As String = ""
    Public Property Money As Decimal = 0
    Public Property Guarantee_No As String = ""
    Public Property Write_Off_Code As String = ""
End Class
