''' <summary>
''' Wraps the list of point rules, which stays Nothing until Point is assigned.
''' </summary>
Public Class Nidin_Discout_Rule
    Private _Point As List(Of Nidin_PointRule)
    Public Property Point As List(Of Nidin_PointRule)
        Get
            Return Me._Point
        End Get
        Set(value As List(Of Nidin_PointRule))
            Me._Point = value
        End Set
    End Property

End Class
