''' <summary>
''' Plain data holder with two string properties and no logic.
''' </summary>
Public Class Eater1
    Property first_name As String
    Property id As String
End Class
