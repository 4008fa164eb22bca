''' <summary>
''' Holds shopper details. The Is_ flags are Integer rather than Boolean and default to 0, and Point
''' links a Nidin_Point record that stays Nothing until assigned.
''' </summary>
Public Class Nidin_Shopper
    Public Property Is_Platform_User As Integer = 0
    Public Property Is_Suspended As Integer = 0
    Public Property Is_Verified As Integer = 0
    Public Property Is_Group_Member As Integer = 0
    Public Property Shopper_ID As Integer = 0
    Public Property shopper_name As String = ""
    Public Property Group_Name As String = ""
    Public Property Group_Member_Name As String = ""
    Public Property Point As Nidin_Point
    Public Property User_No As String = ""
End Class
