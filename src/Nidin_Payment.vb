''' <summary>
''' Holds one payment with its reference number and transaction ID. Its shopper and store payment
''' statuses are Decimal, whereas Nidin_Discount stores them as Integer.
''' </summary>
Public Class Nidin_Payment
    Public Property Pay_Place_Type As Integer = 0
    Public Property Method As String = ""
    Public Property Name As String = ""
    Public Property Money As Decimal = 0
    Public Property Shopper_Payment_Status As Decimal = 0
    Public Property Store_Payment_Status As Decimal = 0
    Public Property Ref_No As String = ""
    Public Property Transaction_ID As String = ""
End Class
