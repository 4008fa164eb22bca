''' <summary>
''' Brief order record with just the order ID, which is zero when absent.
''' </summary>
Public Class Order_Info_Brief
    Public Property Order_ID As Integer = 0
End Class
