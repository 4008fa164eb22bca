''' <summary>
''' Holds one fee as an integer method code, a name and Decimal money.
''' </summary>
Public Class Nidin_Fee_Item
    Public Property Method As Integer = 0
    Public Property Name As String = ""
    Public Property Money As Decimal = 0
End Class
