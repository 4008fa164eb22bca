''' <summary>
''' Holds one discount's Decimal money, plus integer codes for the pay place, the shopper and store
''' payment statuses, and the discount type.
''' </summary>
Public Class Nidin_Discount
    Public Property Pay_Place_Type As Integer = 0
    Public Property Method As String = ""
    Public Property Name As String = ""
    Public Property Money As Decimal = 0
    Public Property Shopper_Payment_Status As Integer = 0
    Public Property Store_Payment_Status As Integer = 0
    Public Property Discount_Type As Integer = 0
End Class
