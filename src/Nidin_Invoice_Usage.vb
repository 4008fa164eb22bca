''' <summary>
''' Holds the invoice carrier fields as strings, plus Npoban and an integer Donate_Code.
''' </summary>
Public Class Nidin_Invoice_Usage
    Public Property Carrier_Type As String = ""
    Public Property Carrier_ID1 As String = ""
    Public Property Carrier_ID2 As String = ""
    Public Property Npoban As String = ""
    Public Property Donate_Code As Integer = 0
End Class
