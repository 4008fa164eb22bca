''' <summary>
''' One list entry, holding the brief order record in Order_Info_Brief.
''' </summary>
Public Class Nidin_Order_Info
    Public Property Order_Info_Brief As Order_Info_Brief
End Class
