''' <summary>
''' A money object of the Uber Eats order: amount in cents, with its currency and display text.
''' </summary>
Public Class Unit_Price
    Public Property amount As Integer
    Public Property currency_code As String
    Public Property formatted_amount As String
End Class

''' <summary>
''' Unit_Price1, Total_Price1, Base_Unit_Price1 and Base_Total_Price1 have exactly the same three
''' fields as Unit_Price, but each is a separate type, so a value of one cannot be assigned to
''' another without copying the fields.
''' </summary>
Public Class Unit_Price1
    Public Property amount As Integer
    Public Property currency_code As String
    Public Property formatted_amount As String
End Class

Public Class Total_Price1
    Public Property amount As Integer
    Public Property currency_code As String
    Public Property formatted_amount As String
End Class

Public Class Base_Unit_Price1
    Public Property amount As Integer
    Public Property currency_code As String
    Public Property formatted_amount As String
End Class

Public Class Base_Total_Price1
    Public Property amount As Integer
    Public Property currency_code As String
    Public Property formatted_amount As String
End Class

''' <summary>
''' Store identifies a store by id and name, both kept as strings.
''' </summary>
Public Class Store
    Public Property id As String
    Public Property name As String
End Class
