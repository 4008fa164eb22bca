''' <summary>
''' Holds a point program's ID, name and code, and the integer User_Point_Amount.
''' </summary>
Public Class Nidin_Point
    Public Property Point_ID As Integer = 0
    Public Property Point_Name As String = ""
    Public Property Point_Code As String = ""
    Public Property User_Point_Amount As Integer = 0

End Class
