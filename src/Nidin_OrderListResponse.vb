''' <summary>
''' List reply: status fields, a count, and brief entries that hold only order IDs.
''' </summary>
Public Class Nidin_OrderListResponse
    Public Property Status As Integer = 0
    Public Property Message As String = ""
    Public Property Description As String = ""
    Public Property Count As Integer = 0
    Public Property List As List(Of Nidin_Order_Info)
End Class
