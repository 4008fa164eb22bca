''' <summary>
''' Detail reply: status, message and description, plus the one Nidin_Order it returns.
''' </summary>
Public Class Nidin_OrderDetailResponse
    Public Property Status As Integer = 0
    Public Property Message As String = ""
    Public Property Description As String = ""
    Public Property Order As Nidin_Order
End Class
