''' <summary>
''' Pairs a status, message and description with a Nidin_Shopper, which starts as Nothing.
''' </summary>
Public Class Nidin_ShopperResponse
    Public Property Status As Integer = 0
    Public Property Message As String = ""
    Public Property Description As String = ""
    Public Property shopper As Nidin_Shopper
End Class
