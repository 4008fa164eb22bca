''' <summary>
''' Pairs a status, message and description with a Nidin_Discout_Rule, which starts as Nothing.
''' </summary>
Public Class Nidin_PointResponse
    Public Property Status As Integer = 0
    Public Property Message As String = ""
    Public Property Description As String = ""
    Public Property Discount As Nidin_Discout_Rule
End Class
